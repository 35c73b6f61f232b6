' Runs the same HTML-container lifecycle as AU4x888009 with its own set of error numbers. PreInit
' confirms the page file exists under the animated-units base URI and opens a titled container.
' Init loads that URL into it. Test reads the page's Bravo variable through the flash element and
' maps it to a score of 100 or 0 plus a message. TestComplete closes the container. The container
' is held by My.Component.ApplicationManager, so each later phase relies on PreInit having opened
' it.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

Friend Class AU4x888010
    Inherits AssignedUnitModel

#Region " Enums "

    ''' <summary>
    ''' Phase-specific codes placed on wrapped exceptions; they differ from every other unit's
    ''' codes, so a logged number points to this class and to one phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x888010_preinit_error = 64510693
        AU4x888010_init_error = 64510695
        AU4x888010_initcomplete_error = 64510696
        AU4x888010_pretest_error = 64510697
        AU4x888010_test_error = 64510699
        AU4x888010_testcomplete_error = 64510701
    End Enum

#End Region

#Region " Propriétés "

#Region " Public "

#Region " Overrides "

    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            ' Declares the Html kind, which fits the container-based phases below.
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#End Region

#End Region

#Region " Protected "

    ''' <summary>
    ''' Casts the inherited pioPaths field to Component.Paths to give access to BaseAnimatedAusUri.
    ''' Because the property is Shadows, not Overrides, code calling through the base type still
    ''' gets the base property; a pioPaths of another type makes CType throw InvalidCastException.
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

#End Region

#Region " Méthodes "

    Public Overrides Function PreInit() As ReadyState
        Dim oReadyState As ReadyState
        Dim osyCommon As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            ' Builds the page URL from the base URI plus the reference and file-name resources.
            ' Init repeats this exact construction, so editing one without the other would check
            ' one file and display a different one.
            oReadyState = My.Component.PreInit.IsHtmlFileExist(osyCommon.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")}), Resources)
            ' Stops early with the check's own state, so no container is created when the page is
            ' missing.
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then Return oReadyState
            ' Opens the container under the resource title; later phases find it through
            ' ApplicationManager.HtmlContainer.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
        Catch WinAppExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Other exceptions get wrapped with the class name and the PreInit code, are logged
            ' via Trace.TraceError, and are thrown with the cause as the inner exception.
            Dim MonExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            MonExcept.ErrorNumber = enuExceptionNumber.AU4x888010_preinit_error
            Trace.TraceError("Error : " & MonExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw MonExcept
        Finally
            osyCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' The base model supplies the final state after the page check succeeds.
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As ReadyState
        Dim osyCommon As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            ' Loads the same URL that PreInit checked into the already-open container.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(osyCommon.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")}))
        Catch WinAppExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim MonExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            MonExcept.ErrorNumber = enuExceptionNumber.AU4x888010_init_error
            Trace.TraceError("Error : " & MonExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw MonExcept
        Finally
            osyCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try

        Catch WinAppExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim MonExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            MonExcept.ErrorNumber = enuExceptionNumber.AU4x888010_initcomplete_error
            Trace.TraceError("Error : " & MonExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw MonExcept
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        ' This phase adds nothing of its own, so the base model decides the result.
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try

        Catch WinAppExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim MonExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            MonExcept.ErrorNumber = enuExceptionNumber.AU4x888010_pretest_error
            Trace.TraceError("Error : " & MonExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw MonExcept
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Result) As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            ' A fresh Result overwrites whatever the caller passed in.
            result = New Result
            ' Calls GetVariable on the flash element for Bravo, and CBool decides the pass flag.
            ' For example, a reply of "True" yields Score 100, and "False" yields 0. A reply CBool
            ' cannot convert raises an exception that surfaces as a test error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' The message resource is picked from the score, so a score of 0 always gets the
            ' response text and 100 the well-done text.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch WinAppExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim MonExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            MonExcept.ErrorNumber = enuExceptionNumber.AU4x888010_test_error
            Trace.TraceError("Error : " & MonExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw MonExcept
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' The phase reports Ok even for a score of 0; the outcome is carried only by result.
        Return New ReadyState(ReadyState.enuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            ' Releases the container PreInit opened, once Test has read from it.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch WinAppExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim MonExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            MonExcept.ErrorNumber = enuExceptionNumber.AU4x888010_testcomplete_error
            Trace.TraceError("Error : " & MonExcept.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw MonExcept
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

End Class
