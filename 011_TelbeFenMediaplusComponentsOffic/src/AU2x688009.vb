' Runs one HTML-based assigned unit through the plugin lifecycle that AssignedUnitModel defines.
' PreInit checks that the HTML file exists and opens the application's HTML container. Init points
' that container at the same URL, Test reads a variable from the loaded content to score the unit,
' and TestComplete closes the container. Each phase writes matching entry and exit trace lines. It
' lets WindowsApplicationException pass through unchanged, wraps any other exception with a
' phase-specific error number, and otherwise finishes by returning the base implementation's
' result, except Test, which returns its own Ok state.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

Friend Class AU2x688009
    Inherits AssignedUnitModel

    ''' <summary>
    ''' One code per lifecycle phase; the catch-all handler of that phase stores it in ErrorNumber
    ''' on the wrapping exception.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU2x688009_PreInit_Error = 22493176
        AU2x688009_Init_Error = 22493177
        AU2x688009_InitComplete_Error = 22493178
        AU2x688009_PreTest_Error = 22493179
        AU2x688009_Test_Error = 22493180
        AU2x688009_TestComplete_Error = 22493181
    End Enum

#Region "Properties implement from abstract class AU"

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows rather than overrides, so code typed as the base sees the base property. Both views
    ''' share the inherited pioPaths field, and the getter throws InvalidCastException if that field
    ''' holds something other than Component.Paths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Overriden methods from abstract class AU"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim lvoCommon As New Tools.Common
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' The URL is BaseAnimatedAusUri joined with the two resource values; Init rebuilds the
            ' same URL, so a change here must be mirrored there.
            Dim lConfig As String = lvoCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName"))
            Dim lReady As AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(lConfig, Resources)
            ' When the file check is not Ok, that state goes straight back to the caller: the
            ' container is not initialized and the base PreInit is skipped.
            If lReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lReady
            End If

            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the class name and the original as inner
            ' exception, logged, then thrown.
            Dim lex As New Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                Me.GetType().ToString, ex)
            lex.ErrorNumber = enuexceptionnumber.AU2x688009_PreInit_Error

            Trace.TraceError("Error : " & lex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw lex
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim lvoCommon As New Tools.Common
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            Try
                ' Uses the container that PreInit initialized, loading the file whose existence
                ' PreInit confirmed.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(lvoCommon.CombineUrl(Paths.BaseAnimatedAusUri, _
                    Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))
            Catch ex As Common.Exceptions.WindowsApplicationException
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim lex As New Common.Exceptions.WindowsApplicationException _
                    ("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                    Me.GetType().ToString, ex)
                lex.ErrorNumber = enuexceptionnumber.AU2x688009_Init_Error

                Trace.TraceError("Error : " & lex.ToString)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Throw lex
            End Try
        Finally
            lvoCommon = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Reset before the base InitComplete runs.
            My.Component.InitComplete.testSave = False
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim lex As New Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                Me.GetType().ToString, ex)
            lex.ErrorNumber = enuexceptionnumber.AU2x688009_InitComplete_Error

            Trace.TraceError("Error : " & lex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw lex
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' No phase-specific work: the method only traces and defers to the base PreTest.
        Try

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim lex As New Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                Me.GetType().ToString, ex)
            lex.ErrorNumber = enuexceptionnumber.AU2x688009_PreTest_Error

            Trace.TraceError("Error : " & lex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw lex
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' Result is ByRef, so the caller's variable is replaced by a fresh object on every
            ' call.
            result = New AssignedUnit.Result
            ' The value of the content variable "Bravo" is converted with CBool. A returned "True"
            ' or True gives 100, while "False" or Nothing gives 0. Text CBool cannot parse throws
            ' InvalidCastException, which the general handler below wraps with Test_Error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' The message follows the score: 0 gets the response text, 100 gets the well-done
            ' text.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim lex As New Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase du test de la classe : " & _
                Me.GetType().ToString, ex)
            lex.ErrorNumber = enuexceptionnumber.AU2x688009_Test_Error

            Trace.TraceError("Error : " & lex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw lex
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test reports Ok as long as the variable could be read, whatever the score; the base Test
        ' is not called.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Ends the HTML session opened in PreInit before the base TestComplete runs.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim lex As New Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                Me.GetType().ToString, ex)
            lex.ErrorNumber = enuexceptionnumber.AU2x688009_TestComplete_Error

            Trace.TraceError("Error : " & lex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lex
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
