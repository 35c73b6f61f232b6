' Runs one HTML-based assigned unit through its lifecycle phases, all of which work on the shared
' My.Component.ApplicationManager HTML container. PreInit checks that the container page exists at
' a URL built from Paths and two resource strings, then opens the container. Init points that
' container at the same URL, InitComplete clears the testSave flag, and Test reads a variable from
' the hosted page to give a score of 100 or 0. TestComplete closes the container, so PreInit must
' run before Init and Test. Each phase writes a start and end trace on every exit path and wraps
' unexpected exceptions with a phase-specific error number.
Imports TelbeFen.Common.Core
Imports TelbeFen.Common.XmlExtension
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

Friend Class AU2x688010

    Inherits AssignedUnitModel

    ''' <summary>
    ''' Only the first value is explicit; the rest count up by one, so Init_Error is 22493183 and
    ''' TestComplete_Error is 22493187. Each phase's generic catch sets its own number, which tells
    ''' you from the error alone which phase failed.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU2x688010_PreInit_Error = 22493182
        AU2x688010_Init_Error
        AU2x688010_InitComplete_Error
        AU2x688010_PreTest_Error
        AU2x688010_Test_Error
        AU2x688010_TestComplete_Error
    End Enum

    ''' <summary>
    ''' Reports the Html kind to callers of the base model.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Reads and writes pioPaths. Its BaseAnimatedAusUri is the root of the container URL built in
    ''' PreInit and Init.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Verifies the page and opens the container. It returns the base PreInit result only when both
    ''' steps succeed, and returns the file check's own ready state otherwise.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim oTools As New Tools.Common()
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oReadyState As AssignedUnit.ReadyState
            ' The URL is the base URI, then the Var_AnimComp_Reference resource, then the
            ' HtmlContainer_FileName resource, in that order. Init rebuilds it from the same three
            ' parts.
            Dim sHtmlFilePath As String = oTools.CombineUrl(Me.Paths.BaseAnimatedAusUri, _
                                                            Me.Resources.GetStringValue("Var_AnimComp_Reference"), _
                                                            Me.Resources.GetStringValue("HtmlContainer_FileName"))

            ' The existence check reports its outcome as a ready state rather than throwing.
            oReadyState = My.Component.PreInit.IsHtmlFileExist _
                            (sHtmlFilePath, _
                             Me.Resources)

            ' On any non-Ok state the method returns early. The container is then never opened and
            ' the base PreInit is skipped.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Opens the container titled with the unit's resource Title. Init and Test later reach
            ' it through HtmlContainer.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            With oException
                .ErrorNumber = enuexceptionnumber.AU2x688010_PreInit_Error
                Trace.TraceError("Error : " & CType(oException, BaseException).ToString)
            End With
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oException
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oTools As New Tools.Common()
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Try
                ' Loads the page whose existence PreInit verified.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(oTools.CombineUrl(Me.Paths.BaseAnimatedAusUri, _
                                                                           Me.Resources.GetStringValue("Var_AnimComp_Reference"), _
                                                                           Me.Resources.GetStringValue("HtmlContainer_FileName")))
            Catch ex As WindowsApplicationException
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                With oException
                    .ErrorNumber = enuexceptionnumber.AU2x688010_Init_Error
                    Trace.TraceError("Error : " & CType(oException, BaseException).ToString)
                End With
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Throw oException
            End Try
        Finally
            ' Releases the helper on both success and failure. The error paths have already
            ' written their end trace before this runs.
            oTools = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Only resets this flag, then defers to the base InitComplete.
            My.Component.InitComplete.testSave = False
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            With oException
                .ErrorNumber = enuexceptionnumber.AU2x688010_InitComplete_Error
                Trace.TraceError("Error : " & CType(oException, BaseException).ToString)
            End With
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oException
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Adds only tracing and exception wrapping around the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            With oException
                .ErrorNumber = enuexceptionnumber.AU2x688010_PreTest_Error
                Trace.TraceError("Error : " & CType(oException, BaseException).ToString)
            End With
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oException
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Because result is ByRef, the caller always receives this new instance, replacing
            ' whatever it passed in.
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
            ' Whatever the hosted page returns is converted with CBool: a true value scores 100,
            ' anything else scores 0. If the conversion fails, it ends in the generic catch as a
            ' Test_Error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", _
                "Bravo")), 100, 0)

            ' The score selects the feedback message: the response text for 0 and the well-done
            ' text for 100.
            If result.Score = 0 Then
                result.Message = Me.Resources.GetBaseStringValue("Html_Response_A_AnimComp")

            Else
                result.Message = Me.Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            With oException
                .ErrorNumber = enuexceptionnumber.AU2x688010_Test_Error
                Trace.TraceError("Error : " & CType(oException, BaseException).ToString)
            End With
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oException
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Returns Ok directly without calling the base Test, and adds an "Ok" argument to the end
        ' trace.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Closes the container opened in PreInit. After this, Init or Test would need PreInit
            ' to run again.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            With oException
                .ErrorNumber = enuexceptionnumber.AU2x688010_TestComplete_Error
                Trace.TraceError("Error : " & CType(oException, BaseException).ToString)
            End With
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oException
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        'Appel de la methode de la classe de base
        Return MyBase.TestComplete
    End Function

End Class
