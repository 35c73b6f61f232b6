' Runs an HTML-based assigned unit through its lifecycle phases and scores it from a value read
' inside the page. PreInit loads the unit's resources, checks that the HTML file exists under the
' animated-units base URI, and then sets up the HTML container with the resource title. Init
' points that container at the same file, Test reads the "Bravo" variable to set the score and
' message, and TestComplete closes the container. Every phase lets a WindowsApplicationException
' pass unchanged. Any other exception is logged and rethrown, wrapped with that phase's error
' number.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.Component
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Common.Exceptions
Imports System.Windows.Forms

Friend Class AU1x688001
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Shared helper that builds the HTML file path in PreInit. Init declares its own local
    ''' instance and does not use this field.
    ''' </summary>
    Dim common As New Tools.Common


#Region " Types "

    ''' <summary>
    ''' Error numbers attached to the wrapped exceptions, one for each lifecycle phase, so a caught
    ''' error shows which phase failed.
    ''' </summary>
    Private Enum enuexceptionnumber As Integer
        AU1x688001_preinit_error = 44507345
        AU1x688001_init_error = 44507346
        AU1x688001_initcomplete_error = 44507347
        AU1x688001_pretest_error = 44507348
        AU1x688001_test_error = 44507349
        AU1x688001_testcomplete_error = 44507350
    End Enum

#End Region
#Region " Overrides "
    ''' <summary>
    ''' Each step must return Ok before the next one runs. The first non-Ok state is returned as it
    ''' is, and the base PreInit is not called.
    ''' </summary>
    Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim result As Base.AssignedUnit.ReadyState = My.Component.[PreInit].initAU(Resources)

            ' A failed resource load ends the phase here, before any file check or container
            ' setup.
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            ' Check for Html file
            Dim htmlFilePath As String = common.CombineUrl(Paths.BaseAnimatedAusUri, New String() _
                                                                                        {My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), _
                                                                                         My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")})

            ' The path joins the base URI with the reference and file-name resource values, in
            ' that order. Init rebuilds the same path.
            result = My.Component.[PreInit].IsHtmlFileExist(htmlFilePath)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

            ' pre initiate Html Container
            My.Component.ApplicationManager.InitHtmlContainer(My.Component.Resources.AuResources.Title)

        Catch exW As WindowsApplicationException
            ' Rethrowing with Throw keeps the original exception and its error number; only
            ' exceptions of other types get wrapped.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exT = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuexceptionnumber.AU1x688001_preinit_error}
            Trace.TraceError("Error : " & exT.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exT
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when resource loading and the file check both returned Ok, so the final
        ' state comes from the base class.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Loads the page into the container that PreInit set up, so PreInit has to run first.
    ''' </summary>
    Overrides Function Init() As Base.AssignedUnit.ReadyState

        ' This local hides the class field of the same name. The outer Try's Finally releases it
        ' whether loading succeeds or throws.
        Dim common As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' The inner Try turns errors into the Init error number, and the outer Try exists only
            ' so the Finally always runs.
            Try
                ' Initialize HTML file
                My.Component.ApplicationManager.HtmlContainer.SetContentPath( _
                    common.CombineUrl(Paths.BaseAnimatedAusUri, New String() _
                                      {My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), _
                                       My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")}))

            Catch exW As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim exT = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuexceptionnumber.AU1x688001_init_error}
                Trace.TraceError("Error : " & exT.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw exT
            End Try
        Finally
            common = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")


        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Only traces the phase and returns the base class's state.
    ''' </summary>
    Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

        Catch exW As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exT = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuexceptionnumber.AU1x688001_initcomplete_error}
            Trace.TraceError("Error : " & exT.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exT
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function


    ''' <summary>
    ''' Only traces the phase and returns the base class's state.
    ''' </summary>
    Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

        Catch exW As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exT = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuexceptionnumber.AU1x688001_pretest_error}
            Trace.TraceError("Error : " & exT.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exT
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the unit from a variable read out of the page's "flash" element, which needs the
    ''' container that Init loaded.
    ''' </summary>
    Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Because result is ByRef, the caller's previous object is replaced with a new one.
            result = New Interfaces.AssignedUnit.Result
            ' Scoring is all or nothing. If the value converts to True through CBool, the score is
            ' 100; otherwise it is 0.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"Bravo"})), 100, 0)
            ' The message follows the score. A score of 0 gets the response text, and 100 gets the
            ' well-done text.
            If result.Score = 0 Then
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch exW As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exT = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuexceptionnumber.AU1x688001_test_error}
            Trace.TraceError("Error : " & exT.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exT
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Returns Ok directly instead of the base Test result, so a 0 score still counts as a
        ' successful phase.
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes the container opened in PreInit, which ends this unit's use of the page.
    ''' </summary>
    Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch exW As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exT = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuexceptionnumber.AU1x688001_testcomplete_error}
            Trace.TraceError("Error : " & exT.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exT
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region


#Region "Attributes"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property
#End Region

#Region "Properties"
    ''' <summary>
    ''' Marks this unit as HTML, the kind that uses the HTML container in the phases above.
    ''' </summary>
    Public Overrides ReadOnly Property Type As AssignedUnitModel.enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property
#End Region

#Region "Property Hider"
    ''' <summary>
    ''' Shadows hides the base Paths member and reads and writes pioPaths directly. PreInit and Init
    ''' get BaseAnimatedAusUri through this property.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region

End Class
