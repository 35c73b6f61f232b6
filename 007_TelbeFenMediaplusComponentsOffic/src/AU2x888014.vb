' Carries out the same lifecycle as the preceding unit for another HTML assigned unit, with its
' own error codes. PreInit checks that the page exists and sets up the container, and Init loads
' that page into it. InitComplete clears a shared flag, and Test converts a page variable into a
' score of 100 or 0. TestComplete closes the container. All shared state lives on
' My.Component.ApplicationManager. Unknown exceptions are wrapped with a number specific to this
' class and phase.
Imports TelbeFen.Common.Exceptions
Imports Mp = TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools

Friend Class AU2x888014
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Six codes, one per phase, continuing directly after the numbers used by AU2x888013; keep new
    ''' codes distinct from both ranges.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU2x888014_preinit_error = &H4714587
        AU2x888014_init_error = &H4714588
        AU2x888014_initcomplete_error = &H4714589
        AU2x888014_pretest_error = &H471458A
        AU2x888014_test_error = &H471458B
        AU2x888014_testcomplete_error = &H471458C
    End Enum

#Region "Class"

#Region "Properties"

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property

    ''' <summary>
    ''' Declared Shadows, so only calls made through this class's type use this getter and setter
    ''' over pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Lifecycle methods"

    ''' <summary>
    ''' If the page check result is not Ok, that state goes back to the caller unchanged, and
    ''' neither the container setup nor MyBase.PreInit runs.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oCommon As New AssignedUnits.Tools.Common
        Dim enuReady As Mp.Base.AssignedUnit.ReadyState

        Call Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' The URL is assembled from the base animated-unit URI plus the reference and file
            ' name resource values; Init builds the identical string.
            enuReady = My.Component.PreInit.IsHtmlFileExist(oCommon.CombineUrl(Paths.BaseAnimatedAusUri, _
                                    Resources.GetStringValue("Var_AnimComp_Reference"), _
                                    Resources.GetStringValue("HtmlContainer_FileName")), Resources)
            If enuReady.ReadyState <> Mp.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReady
            End If

            My.Component.ApplicationManager.InitHtmlContainer(MyBase.Resources.Title)


        Catch ex As WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are re-raised as they are,
            ' keeping their own error number.
            Call Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Other exceptions become a WindowsApplicationException with the inner exception
            ' attached and the preinit code, and are written to the trace log first.
            Dim newExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newExcept.ErrorNumber = enuexceptionnumber.AU2x888014_preinit_error
            Trace.TraceError("Error : " & newExcept.ToString)
            Call Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newExcept
        End Try

        Call Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Loads the page checked in PreInit into the container, then returns whatever the base Init
    ''' returns.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oCommon As New AssignedUnits.Tools.Common

        Call Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            My.Component.ApplicationManager.HtmlContainer.SetContentPath(oCommon.CombineUrl(Paths.BaseAnimatedAusUri, _
                Resources.GetStringValue("Var_AnimComp_Reference"), _
                Resources.GetStringValue("HtmlContainer_FileName")))

        Catch ex As WindowsApplicationException
            Call Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newExcept.ErrorNumber = enuexceptionnumber.AU2x888014_init_error
            Trace.TraceError("Error : " & newExcept.ToString)
            Call Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newExcept
        Finally
            ' Runs on success and failure alike, releasing the local helper reference.
            oCommon = Nothing
        End Try

        Call Tracehelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Call Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Sets the shared testSave flag to False on My.Component before base processing.
            My.Component.InitComplete.testSave = False

        Catch ex As WindowsApplicationException
            Call Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newExcept.ErrorNumber = enuexceptionnumber.AU2x888014_initcomplete_error
            Trace.TraceError("Error : " & newExcept.ToString)
            Call Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newExcept
        End Try

        Call Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Only tracing and the base PreTest call happen here.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Call Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

        Catch ex As WindowsApplicationException
            Call Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newExcept.ErrorNumber = enuexceptionnumber.AU2x888014_pretest_error
            Trace.TraceError("Error : " & newExcept.ToString)
            Call Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newExcept
        End Try

        Call Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' A fresh Result is assigned to the ByRef parameter first, so the caller's previous object is
    ''' replaced even if the page call then fails.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Mp.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Call Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            ' The page value goes through CBool: True gives 100, False or Nothing gives 0, and an
            ' unconvertible value throws and is reported with the test error number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

            ' The score has only two possible values, 0 or 100, so this test picks the failure or
            ' success message.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch ex As WindowsApplicationException
            Call Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newExcept.ErrorNumber = enuexceptionnumber.AU2x888014_test_error
            Trace.TraceError("Error : " & newExcept.ToString)
            Call Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newExcept
        End Try

        Call Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Ok is returned whatever the score; callers must read result for the outcome, and
        ' MyBase.Test is not invoked.
        Return New Mp.Base.AssignedUnit.ReadyState(Mp.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Call Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' Closes the HTML container before the base TestComplete runs, ending the unit's use
            ' of it.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException
            Call Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newExcept.ErrorNumber = enuexceptionnumber.AU2x888014_testcomplete_error
            Trace.TraceError("Error : " & newExcept.ToString)
            Call Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newExcept
        End Try

        Call Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

End Class
