' Runs one HTML-based assigned unit through the lifecycle of AssignedUnitModel. PreInit checks
' that the unit's HTML file exists and opens the shared HTML container. Init points that container
' at the same file, Test reads a "Bravo" variable from its "flash" element to score 100 or 0, and
' TestComplete closes it. The container lives in shared application state, so PreInit must succeed
' before Init and Test can use it. Every phase brackets its work with trace start and end calls,
' rethrows WindowsApplicationException as it is, and wraps any other exception with that phase's
' error number.
#Region " Imports "

Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports System.Diagnostics
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
#End Region

Class AU2x888015
    Inherits AssignedUnitModel
#Region " Variables "
#End Region

#Region " Enumerations "
    ''' <summary>
    ''' Error numbers given to wrapped exceptions, one per lifecycle phase and in phase order, so a
    ''' logged number shows which phase failed.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU2x888015_preinit_error = 74532237
        AU2x888015_init_error = 74532238
        AU2x888015_initcomplete_error = 74532239
        AU2x888015_pretest_error = 74532240
        AU2x888015_test_error = 74532241
        AU2x888015_testcomplete_error = 74532242
    End Enum
#End Region

#Region " Properties "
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
    ''' Declared Shadows, not Overrides, so a call through an AssignedUnitModel reference reaches
    ''' the base member, while this class's own code reads and writes pioPaths through this
    ''' property.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region " Methods "
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Dim sharedComponent As New Tools.Common()
        Tracehelp.DebutTrace(MyBase.GetType.ToString(), "PreInit")
        Try

            ' The file URL joins the base animated-units URI, the reference resource and the
            ' container file name. If the check is not Ok, the method returns the check's state at
            ' once, without opening the container or calling MyBase.PreInit.
            Dim PreInitReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(sharedComponent.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName")), Me.Resources)
            If PreInitReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(MyBase.GetType.ToString(), "PreInit")
                Return PreInitReadyState
            End If

            ' Opens the shared container titled with the unit's resource title; Init and Test both
            ' use it afterwards.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch ex As WindowsApplicationException
            ' Only the trace is closed here; the bare Throw keeps the original stack and error
            ' number.
            Tracehelp.FinTrace(MyBase.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure becomes a WindowsApplicationException that keeps the original as
            ' its inner exception. It gets the phase's error number and is logged before it is
            ' thrown.
            Dim _ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyBase.GetType().ToString(), ex)
            _ex.ErrorNumber = enuexceptionnumber.AU2x888015_preinit_error
            Trace.TraceError("Error : " & _ex.ToString)
            Tracehelp.FinTrace(MyBase.GetType.ToString(), "PreInit")
            Throw _ex
        End Try
        Tracehelp.FinTrace(MyBase.GetType.ToString(), "PreInit")
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim sharedComponent As New Tools.Common()
        Tracehelp.DebutTrace(MyBase.GetType.ToString(), "Init")
        Try

            ' Builds exactly the URL that PreInit checked; if the two expressions diverge, the
            ' container loads a file that was never checked.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(sharedComponent.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName")))

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(MyBase.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim _ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType().ToString(), ex)
            _ex.ErrorNumber = enuexceptionnumber.AU2x888015_init_error
            Trace.TraceError("Error : " & _ex.ToString)
            Tracehelp.FinTrace(MyBase.GetType.ToString(), "Init")
            Throw _ex
        Finally
            ' The Finally block clears the local helper on success and on failure alike.
            sharedComponent = Nothing
        End Try
        Tracehelp.FinTrace(MyBase.GetType.ToString(), "Init")
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(MyBase.GetType.ToString(), "InitComplete")
        Try

            ' Clears the shared testSave flag once initialisation finishes, before any test runs.
            My.Component.InitComplete.testSave = False

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(MyBase.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim _ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType().ToString(), ex)
            _ex.ErrorNumber = enuexceptionnumber.AU2x888015_initcomplete_error
            Trace.TraceError("Error : " & _ex.ToString)
            Tracehelp.FinTrace(MyBase.GetType.ToString(), "InitComplete")
            Throw _ex
        End Try
        Tracehelp.FinTrace(MyBase.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(MyBase.GetType.ToString(), "PreTest")
        ' PreTest has no work of its own; it only traces and returns the base result.
        Try
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim _ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType().ToString(), ex)
            _ex.ErrorNumber = enuexceptionnumber.AU2x888015_pretest_error
            Trace.TraceError("Error : " & _ex.ToString)
            Tracehelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
            Throw _ex
        End Try
        Tracehelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(MyBase.GetType.ToString(), "Test")
        Try
            ' Because result is ByRef, the caller always receives a new Result, even if it passed
            ' Nothing.
            result = New AssignedUnit.Result
            ' Calls GetVariable("Bravo") on the embedded "flash" element and converts the reply
            ' with CType. A reply of True or "true" gives 100, and False gives 0. A reply that
            ' cannot convert throws and is wrapped with the test error number.
            result.Score = If(CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"}), Boolean), 100, 0)

            ' The message follows the score: 0 selects the response text and 100 the well-done
            ' text, both read from the base resources.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(MyBase.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim _ex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyBase.GetType().ToString(), ex)
            _ex.ErrorNumber = enuexceptionnumber.AU2x888015_test_error
            Trace.TraceError("Error : " & _ex.ToString)
            Tracehelp.FinTrace(MyBase.GetType.ToString(), "Test")
            Throw _ex
        End Try
        ' Test returns Ok itself instead of deferring to MyBase.Test, and it adds "Ok" to the
        ' closing trace.
        Tracehelp.FinTrace(MyBase.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(MyBase.GetType.ToString(), "TestComplete")
        Try
            ' Closes the container opened in PreInit; any failure is wrapped with the testcomplete
            ' error number.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim _ex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyBase.GetType().ToString(), ex)
            _ex.ErrorNumber = enuexceptionnumber.AU2x888015_testcomplete_error
            Trace.TraceError("Error : " & _ex.ToString)
            Tracehelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
            Throw _ex
        End Try
        Tracehelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#Region " Events "
#End Region

End Class
