' Runs an HTML-based assigned unit through the AssignedUnitModel lifecycle phases. PreInit builds
' the container page URL from the base animated path and two resource strings, stops with the
' check's ReadyState if the page is not found, and otherwise opens the HTML container with the
' resource title. Init then points that container at the same URL, Test reads a variable from the
' loaded page to score it, and TestComplete closes the container. Each phase rethrows
' WindowsApplicationException unchanged, wraps any other exception with that phase's error number,
' and closes its trace on every exit path.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1.Component

Friend Class AU2x688005
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Error numbers are consecutive, one per phase, so a logged ErrorNumber identifies which
    ''' lifecycle phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU2x688005_PreInit_Error = 22493152
        AU2x688005_Init_Error = 22493153
        AU2x688005_InitComplete_Error = 22493154
        AU2x688005_PreTest_Error = 22493155
        AU2x688005_Test_Error = 22493156
        AU2x688005_TestComplete_Error = 22493157
    End Enum

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths to expose pioPaths as Component.Paths; the CType cast throws
    ''' InvalidCastException if pioPaths holds an object of an unrelated type, and Nothing passes
    ''' through.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Chargement et initialisation"
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim commonNew As New Tools.Common
        Dim objReadyState As ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' The same three-part URL is rebuilt in Init, so both phases must keep using the same
            ' resource keys or the existence check and the loaded page will differ.
            Dim strPath As String = commonNew.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName"))

            objReadyState = My.Component.PreInit.IsHtmlFileExist(strPath, Resources)

            ' A non-Ok result returns before the container is created and before MyBase.PreInit
            ' runs, so the caller receives the file check's own state.
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If
            ' Opening the container here is what gives Init a HtmlContainer to call SetContentPath
            ' on.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exceptionOut As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            exceptionOut.ErrorNumber = enuExceptionNumber.AU2x688005_PreInit_Error
            Trace.TraceError("Error : " & exceptionOut.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exceptionOut
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim commonNew As New Tools.Common

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        ' The outer Try exists only for the Finally, which clears the local helper on both normal
        ' and exception exits.
        Try
            Try
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(commonNew.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim exceptionOut As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
                exceptionOut.ErrorNumber = enuExceptionNumber.AU2x688005_Init_Error
                Trace.TraceError("Error : " & exceptionOut.ToString())
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Throw exceptionOut
            End Try
        Finally
            commonNew = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Resets the shared testSave flag on My.Component.InitComplete before the test phase
            ' starts.
            My.Component.InitComplete.testSave = False
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exceptionOut As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exceptionOut.ErrorNumber = enuExceptionNumber.AU2x688005_InitComplete_Error
            Trace.TraceError("Error : " & exceptionOut.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exceptionOut
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' The body is empty, so PreTest only traces and returns the base result; the handlers are
        ' shaped so that logic added here gets PreTest_Error wrapping.
        Try

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exceptionOut As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            exceptionOut.ErrorNumber = enuExceptionNumber.AU2x688005_PreTest_Error
            Trace.TraceError("Error : " & exceptionOut.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exceptionOut
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Result is ByRef and is replaced with a new instance, so any object the caller passed
            ' in is discarded rather than filled.
            result = New Result()
            ' The value returned for "Bravo" from the "flash" element goes through CBool: a value
            ' of True or "True" scores 100 and False scores 0, while a value CBool cannot convert
            ' throws InvalidCastException, which is wrapped below as Test_Error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' Only the two scores 0 and 100 are possible, so this picks the retry message for 0
            ' and the success message otherwise.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exceptionOut As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            exceptionOut.ErrorNumber = enuExceptionNumber.AU2x688005_Test_Error
            Trace.TraceError("Error : " & exceptionOut.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exceptionOut
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test returns Ok itself instead of calling MyBase.Test, so whether the score is 0 or 100
        ' does not change the returned state.
        Return (New ReadyState(ReadyState.EnuReadyState.Ok))
    End Function

    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Closing the container here ends the HtmlContainer that PreInit opened and Init
            ' loaded, so Test must run before this phase.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exceptionOut As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            exceptionOut.ErrorNumber = enuExceptionNumber.AU2x688005_TestComplete_Error
            Trace.TraceError("Error : " & exceptionOut.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exceptionOut
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property
End Class
