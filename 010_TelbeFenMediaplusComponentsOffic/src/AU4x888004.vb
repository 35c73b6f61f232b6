' Drives an HTML-type assigned unit through its lifecycle phases around one shared HTML container
' held by ApplicationManager. PreInit resolves the page URL from the animated-units base URI plus
' two resource strings, confirms the page exists and opens the container. Init loads that URL into
' the container, Test scores 100 or 0 from the page's "Bravo" variable, and TestComplete closes
' the container. The order matters because every phase after PreInit uses the container that
' PreInit opens. Each phase logs entry and exit, and wraps foreign exceptions under its own error
' number.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports AuC = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports AssignedUnitInterfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1

Friend Class AU4x888004
    Inherits AssignedUnitModel

#Region "Constantes"
    ''' <summary>
    ''' One error number per phase, assigned to the WindowsApplicationException that wraps a failure
    ''' so the log shows which phase of this unit broke.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x888004_preinit_error = 64510631
        AU4x888004_init_error = 64510632
        AU4x888004_initcomplete_error = 64510633
        AU4x888004_pretest_error = 64510634
        AU4x888004_test_error = 64510635
        AU4x888004_testcomplete_error = 64510636
    End Enum
#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property [Guid]() As System.Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Typed access to the base pioPaths field. The getter fails with InvalidCastException if that
    ''' field holds another type, and the setter writes the field directly.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Méthodes Publiques"

    ''' <summary>
    ''' If the page is missing or otherwise not Ok, the check's own state goes back to the caller.
    ''' Neither the container nor MyBase.PreInit is touched in that case.
    ''' </summary>
    Public Overrides Function PreInit() As AuC.ReadyState
        Dim myCommon As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim oRs As AuC.ReadyState

            ' The URL combines the base URI, the unit reference and the container file name. Init
            ' recomputes it identically, so the two must change together.
            oRs = My.Component.PreInit.IsHtmlFileExist(myCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")), Resources)

            If oRs.ReadyState <> AuC.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oRs
            End If

            ' Opens the container under the unit's resource title; later phases depend on it
            ' existing.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Exceptions already of the application type pass through untouched, keeping their
            ' error number; others are wrapped below.
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x888004_preinit_error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myEx
        Finally
            ' Runs on every exit, including the early return with a non-Ok state.
            myCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AuC.ReadyState
        Dim myCommon As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Loads into the container the page whose existence PreInit verified. An exception of
            ' another type is reported as init_error.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(myCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x888004_init_error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myEx
        Finally
            myCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AuC.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x888004_initcomplete_error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AuC.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x888004_pretest_error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Always assigns a fresh result. The score depends on the page's answer to
    ''' GetVariable("Bravo") on the flash element, converted with CBool. For example, a reply of
    ''' True gives 100, and False or Nothing gives 0. An unconvertible reply throws and is wrapped
    ''' as test_error. On success the phase returns Ok directly, without calling MyBase.Test.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnitInterfaces.Result) As AuC.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            result = New AssignedUnitInterfaces.Result
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' The message tracks the score: the response text for 0 and the well-done text for
            ' 100, both taken from the base strings.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x888004_test_error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myEx
        End Try

        ' The "Ok" argument marks a completed test in the exit trace.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AuC.ReadyState(AuC.ReadyState.enuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AuC.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Closes the container from PreInit. A failure here prevents MyBase.TestComplete from
            ' running.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x888004_testcomplete_error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function
#End Region

End Class
