' Runs one HTML-type assigned unit through the lifecycle hooks that its AssignedUnitModel base
' exposes. PreInit checks that the unit's HTML file exists and calls InitHtmlContainer. Init
' points that container at the same file, and Test reads a "Bravo" variable from the page to
' produce a 0 or 100 score. TestComplete then calls CloseHtmlContainer. Every hook follows one
' pattern: a WindowsApplicationException is rethrown untouched, and any other error is wrapped
' with this class's error number.
Imports TelbeFen.Common
Imports TelbeFen.Common.Component.FileManagement
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Localization.MultiLangString
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Localization
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My
Imports TelbeFen.Common.Exceptions.BaseException

Friend Class AU2x688015
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers put on wrapped exceptions, one per lifecycle hook, so a logged failure shows
    ''' which phase raised it.
    ''' </summary>
    Private Enum enuexceptionnumber As Integer
        AU2x688015_PreInit_Error = 22493212
        AU2x688015_Init_Error = 22493213
        AU2x688015_InitComplete_Error = 22493214
        AU2x688015_PreTest_Error = 22493215
        AU2x688015_Test_Error = 22493226
        AU2x688015_TestComplete_Error = 22493217
    End Enum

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
    ''' Hides the base Paths member; reads and writes pioPaths directly.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' The HTML file URL is built here and again in Init, so both must use the same resource keys.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Dim objCommon As New Tools.Common

        Tracehelp.DebutTrace(Me.[GetType]().ToString(), "PreInit")

        Try
            Dim ReadyState As ReadyState = My.Component.PreInit.IsHtmlFileExist(objCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")), Resources)
            ' When the file check is not Ok, its ReadyState goes back to the caller as is and
            ' InitHtmlContainer is never called.
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
                Return ReadyState
            End If
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch ex As WindowsApplicationException
            ' FinTrace runs before every exit path so each DebutTrace stays paired in the trace
            ' log.
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
            ' A bare Throw keeps the original stack trace and error number of an exception already
            ' in the application's type.
            Throw
        Catch ex As Exception
            ' Any other error is wrapped with PreInit_Error, logged through Trace.TraceError, then
            ' thrown.
            Dim e As New WindowsApplicationException(("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.[GetType]().ToString()), ex)
            e.ErrorNumber = enuexceptionnumber.AU2x688015_PreInit_Error
            Trace.TraceError("Error : " & e.ToString)
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
            Throw e
        End Try

        Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Expects the container set up in PreInit; loads the same combined URL into it.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim objCommon As New Tools.Common()
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Try
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(objCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))
            Catch ex2 As WindowsApplicationException
                Tracehelp.FinTrace(Me.[GetType]().ToString, "Init")
                Throw
            Catch ex2 As Exception
                Dim e2 As New WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.[GetType]().ToString), ex2)
                e2.ErrorNumber = enuexceptionnumber.AU2x688015_Init_Error
                Trace.TraceError("Error : " & e2.ToString)
                Tracehelp.FinTrace(Me.[GetType]().ToString, "Init")
                Throw e2
            End Try
        Finally
            ' Runs on success and on failure, releasing the helper whether or not SetContentPath
            ' threw.
            objCommon = Nothing
        End Try

        Tracehelp.FinTrace(Me.[GetType].ToString, "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As ReadyState
        Tracehelp.DebutTrace(Me.[GetType]().ToString(), "InitComplete")
        Try
            ' Clears the shared testSave flag on the component before the test phase begins.
            My.Component.InitComplete.testSave = False
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.[GetType]().ToString()), ex)
            e.ErrorNumber = enuexceptionnumber.AU2x688015_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
            Throw e
        End Try
        Tracehelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")

        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' The Try block is empty, so this hook only traces and returns the base PreTest result.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try


        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim ex1 As New WindowsApplicationException(("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.[GetType]().ToString()), ex)
            ex1.ErrorNumber = enuexceptionnumber.AU2x688015_PreTest_Error
            Trace.TraceError("Error : " & ex1.ToString)
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
            Throw ex1
        End Try

        Tracehelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Replaces the caller's result with a new Result object, so any earlier value passed in is
    ''' discarded.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            result = New Client.Plugin.Interfaces.AssignedUnit.Result()
            ' CBool decides the score from the returned value: a value that converts to True gives
            ' 100, while Nothing or a value that converts to False gives 0. A value CBool cannot
            ' convert throws and is wrapped as Test_Error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' A score of 0 gets the response message and 100 gets the well-done message, both read
            ' through GetBaseStringValue.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim e As WindowsApplicationException
            e = New WindowsApplicationException(("Une erreur est survenue durant la phase du test de la classe : " & Me.[GetType]().ToString), ex)
            e.ErrorNumber = enuexceptionnumber.AU2x688015_Test_Error
            Trace.TraceError("Error : " & e.ToString)
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "Test")
            Throw e
        End Try

        Tracehelp.FinTrace(Me.[GetType]().ToString(), "Test", "Ok")
        ' Returns Ok whether the score is 0 or 100, instead of the base Test result; only an
        ' exception signals failure.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Calls CloseHtmlContainer on the container that PreInit set up, after Test has read
            ' from it.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException(("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.[GetType]().ToString()), ex)
            e.ErrorNumber = enuexceptionnumber.AU2x688015_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString())
            Tracehelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
            Throw e
        End Try
        Tracehelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function

End Class
