' Runs one HTML-based assigned unit through the plugin lifecycle phases PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks that the container page exists and
' opens the HTML container, Init loads that page into it, Test scores the learner from a variable
' read inside the page, and TestComplete closes the container. The container is shared through
' My.Component.ApplicationManager, so PreInit must succeed before Init or Test can use it. Every
' phase traces its entry and exit, passes WindowsApplicationException on unchanged, and wraps any
' other exception with a phase-specific error number.
Imports System.Drawing.Printing
Imports System.Web
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports System.IO.Path
Imports System.Windows.Forms
Friend Class AU2x688012
    Inherits AssignedUnitModel
#Region "Error Handling"
    ''' <summary>
    ''' Only the first member has an explicit value; the rest count up by one, so Init_Error is
    ''' 22493195 and TestComplete_Error is 22493199.
    ''' </summary>
    Private Enum EnuExceptionNumber
        AU2x688012_PreInit_Error = 22493194
        AU2x688012_Init_Error
        AU2x688012_InitComplete_Error
        AU2x688012_PreTest_Error
        AU2x688012_Test_Error
        AU2x688012_TestComplete_Error
    End Enum
#End Region

    Public Sub New()
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Tells the host that this unit is of the Html kind.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows rather than Overrides because the type differs from the base member's; code holding
    ''' a base-typed reference still reaches the base Paths, not pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region
#Region "Methods"
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim mioCommon As New Tools.Common
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            'Test si le fichier HTML est bien présent dans le plugin
            Dim PageReference As String = mioCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName"))
            Dim ReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(PageReference, Resources)
            ' On any state other than Ok the check's ReadyState goes back to the caller as is, so
            ' the container is not opened and MyBase.PreInit is not called.
            If ReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ReadyState
            End If

            ' The container is created here and is then used by Init and Test and closed by
            ' TestComplete.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw

        Catch ex As System.Exception
            Dim eWEx As WindowsApplicationException
            eWEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString, ex)
            eWEx.ErrorNumber = EnuExceptionNumber.AU2x688012_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " + eWEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw eWEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when the page exists and the container opened, so the base state decides
        ' the final result.
        Return MyBase.PreInit()

    End Function
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim mioCommon As New Tools.Common
        Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            Try

                ' Loads into the container that PreInit created, using the same URL that PreInit
                ' checked.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath( _
                    mioCommon.CombineUrl(Paths.BaseAnimatedAusUri, _
                        Resources.GetStringValue("Var_AnimComp_Reference"), _
                        Resources.GetStringValue("HtmlContainer_FileName")))
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw

            Catch ex As System.Exception
                Dim eWEx As WindowsApplicationException
                eWEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, ex)
                eWEx.ErrorNumber = EnuExceptionNumber.AU2x688012_Init_Error
                System.Diagnostics.Trace.TraceError("Error : " + eWEx.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw eWEx
            End Try
        Finally
            ' Runs on both the success and the rethrow paths, dropping the local helper either
            ' way.
            mioCommon = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            ' Clears the shared testSave flag before the base InitComplete runs.
            My.Component.InitComplete.testSave = False
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As System.Exception
            Dim eWEx As WindowsApplicationException
            eWEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, ex)
            eWEx.ErrorNumber = EnuExceptionNumber.AU2x688012_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " + eWEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw eWEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function


    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        ' Nothing is done in this phase beyond tracing, so the result comes wholly from
        ' MyBase.PreTest.
        Try
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As System.Exception
            Dim eWEx As WindowsApplicationException
            eWEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString, ex)
            eWEx.ErrorNumber = EnuExceptionNumber.AU2x688012_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " + eWEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw eWEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            ' result is ByRef, so the caller's reference is replaced by this new object rather
            ' than filled in.
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            ' The value returned by InvokeMember on the "flash" member is used as the condition:
            ' true gives a score of 100 and false gives 0, with no partial scores.
            result.Score = If(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo"), 100, 0)
            ' A score of 0 gets the response message and 100 gets the well-done message, both from
            ' base resources.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As System.Exception
            Dim eWEx As WindowsApplicationException
            eWEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            eWEx.ErrorNumber = EnuExceptionNumber.AU2x688012_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " + eWEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw eWEx
        End Try
        ' Test returns Ok directly rather than calling MyBase.Test, so pass or fail is carried
        ' only by result.Score.
        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            ' Closes the container opened in PreInit. After this, Init or Test would need PreInit
            ' to run again.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim eWEx As WindowsApplicationException
            eWEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            eWEx.ErrorNumber = EnuExceptionNumber.AU2x688012_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " + eWEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw eWEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region
End Class
