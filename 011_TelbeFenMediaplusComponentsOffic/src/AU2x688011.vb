' Runs an HTML-hosted assigned unit through its lifecycle phases, each of which traces its start
' and end and defers to the base class once it succeeds. PreInit checks that the container page
' exists under the animated units base URI and sets up the HTML container, and Init loads that
' same page into it. Test reads a value from the page's "flash" element to score 100 or 0, and
' TestComplete closes the container. In every phase a WindowsApplicationException is rethrown as
' it is, while any other exception is wrapped with that phase's error number and logged.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Friend Class AU2x688011
    Inherits AssignedUnitModel

    ''' <summary>
    ''' One consecutive code per lifecycle phase, from 22493188 to 22493193, stored in the wrapping
    ''' exception's ErrorNumber so a logged failure shows which phase raised it.
    ''' </summary>
    Private Enum enuexceptionnumber As Integer
        ''' <summary>
        ''' Erreur à la pré-initialisation de la classse AU2x688011
        ''' </summary>
        AU2x688011_PreInit_Error = 22493188
        ''' <summary>
        ''' Erreur à l'initialisation de la classse AU2x688011
        ''' </summary>
        AU2x688011_Init_Error = 22493189
        ''' <summary>
        ''' Erreur à l'initcomplete de la classse AU2x688011
        ''' </summary>
        AU2x688011_InitComplete_Error = 22493190
        ''' <summary>
        ''' Erreur à la préparation du test de la classse AU2x688011
        ''' </summary>
        AU2x688011_PreTest_Error = 22493191
        ''' <summary>
        ''' Erreur au test de la classse AU2x688011
        ''' </summary>
        AU2x688011_Test_Error = 22493192
        ''' <summary>
        ''' Erreur au testcomplete de la classse AU2x688011
        ''' </summary>
        AU2x688011_TestComplete_Error = 22493193


    End Enum

    ''' <summary>
    ''' Always reports the Html unit type, which matches the HTML container the phases below drive.
    ''' </summary>
    Public Overrides ReadOnly Property Type As AssignedUnitModel.enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property


    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Shadows the inherited member, so Paths in this class's code reads and writes pioPaths, while
    ''' code holding a base-typed reference sees the base member instead.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return pioPaths

        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value

        End Set
    End Property


    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim tool As Tools.Common = New Tools.Common()
        Call Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try

            ' The page URL joins the base URI, the component reference and the container file name
            ' from resources; Init rebuilds the same URL, so both places must change together.
            Dim stHtmlFile As String = tool.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName"))
            Dim readyStat As AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(stHtmlFile, Resources)
            ' Any state other than Ok is returned at once, which skips container setup and
            ' MyBase.PreInit.
            If readyStat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return readyStat
            End If

            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch ex As WindowsApplicationException

            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw

        Catch ex As System.Exception
            ' The original exception becomes the inner exception, so its detail stays in the
            ' logged text.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuexceptionnumber.AU2x688011_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw newEx

        End Try
        Call Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when the page exists and the container was set up without error.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Loads the page into the container that PreInit set up, so it relies on PreInit having
    ''' succeeded first.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim tool As Tools.Common = New Tools.Common()
        Call Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            ' The inner Try does the wrapping and the outer Finally releases the helper whether
            ' the call succeeds or fails.
            Try

                My.Component.ApplicationManager.HtmlContainer.SetContentPath(tool.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))
            Catch ex As WindowsApplicationException

                Call Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw

            Catch ex As System.Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
                newEx.ErrorNumber = enuexceptionnumber.AU2x688011_Init_Error
                Trace.TraceError("Error : " & newEx.ToString)
                Call Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw newEx

            End Try
        Finally
            ' Runs on both the success and the exception paths, after the inner handler has
            ' already written the end trace.
            tool = Nothing
        End Try
        Call Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Call Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try


            ' Clears the testSave flag on the shared InitComplete component before the base
            ' InitComplete runs.
            My.Component.InitComplete.testSave = False

        Catch ex As WindowsApplicationException
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As System.Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuexceptionnumber.AU2x688011_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw newEx

        End Try
        Call Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete


    End Function

    ''' <summary>
    ''' Adds only tracing around MyBase.PreTest, because its Try block is empty.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Call Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try

        Catch ex As WindowsApplicationException
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuexceptionnumber.AU2x688011_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw newEx

        End Try
        Call Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Call Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            ' Because result is ByRef, the caller gets this new Result even when scoring fails
            ' later.
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            ' Reads the "Bravo" variable through the "flash" element and converts it with CBool;
            ' for example, a returned "True" gives a score of 100 and anything that converts to
            ' False gives 0. A value that CBool cannot convert throws and is wrapped as
            ' Test_Error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' Only the two possible scores exist, so 0 selects the response message and 100
            ' selects the well-done message.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As WindowsApplicationException
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuexceptionnumber.AU2x688011_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw newEx
        End Try
        ' Ends with an extra "Ok" trace argument and returns a new Ok state directly, without
        ' calling MyBase.Test.
        Call Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Call Tools.Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            ' Closes the container that the earlier phases opened and filled, so no later phase
            ' can read from the page.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuexceptionnumber.AU2x688011_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Call Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw newEx
        End Try
        Call Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function


End Class
