' Runs the lifecycle of an assigned unit that shows an HTML animation and scores it. PreInit
' checks that the container template exists and creates the HTML container, Init loads that
' template into it, Test reads a value back from the page, and TestComplete closes the container,
' so the phases must run in that order. Each phase passes WindowsApplicationException up unchanged
' and wraps any other exception with a phase-specific error number. Every exit path closes the
' trace opened at the start of the phase.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

Class AU2x688014
    Inherits AssignedUnitModel

    ''' <summary>
    ''' One error number per lifecycle phase, written to ErrorNumber on the wrapped exception so a
    ''' caller can tell which phase failed without parsing the French message.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU2x688014_PreInit_Error = 22493206
        AU2x688014_Init_Error = 22493207
        AU2x688014_InitComplete_Error = 22493208
        AU2x688014_PreTest_Error = 22493209
        AU2x688014_Test_Error = 22493210
        AU2x688014_TestComplete_Error = 22493211
    End Enum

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
    ''' Views the inherited pioPaths field as Component.Paths; DirectCast throws
    ''' InvalidCastException if the stored object is of another type.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

    Overloads Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim loCommonTools As New Tools.Common

        'debug
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' The template path joins BaseAnimatedAusUri with the reference folder and container
            ' file name taken from resources; Init rebuilds the same path on its own, so both
            ' expressions must be changed together.
            Dim lsTemplateFilePath As String = loCommonTools.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")})

            'Dans cette fonction il faut vérifier que le template existe
            'Il faut retourner une erreur car le fichier est indispensable à l'exécution
            Dim loAssignedUnitReadyState As AssignedUnit.ReadyState

            'PreInit est bien executée par le projet de l'AU
            loAssignedUnitReadyState = My.Component.PreInit.IsHtmlFileExist(lsTemplateFilePath, Me.Resources)
            ' On any state other than Ok, the state from the existence check is returned as is, so
            ' the container is not created and MyBase.PreInit is not reached.
            If loAssignedUnitReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loAssignedUnitReadyState

            End If

            'init container
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch loExcept As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack trace, and exceptions that are already
            ' WindowsApplicationException are not wrapped a second time.
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = CType(enuexceptionnumber.AU2x688014_PreInit_Error, Integer)
            Trace.TraceError("Error : " & ex2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex2
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only after the template was found and the container initialised; the final ready
        ' state comes from the base class.
        Return MyBase.PreInit
    End Function

    Overloads Overrides Function Init() As AssignedUnit.ReadyState
        Dim loCommonTools As New Tools.Common

        'debug
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Try
                'Chargement du fichier html d'animation
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(loCommonTools.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")}))
            Catch loExcept As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
                ex2.ErrorNumber = CType(enuexceptionnumber.AU2x688014_Init_Error, Integer)
                Trace.TraceError("Error : " & ex2.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Throw ex2
            End Try
        Finally
            ' Clearing the local runs on success and on failure; the trace and base call after it
            ' run only when nothing was thrown.
            loCommonTools = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    Overrides Function InitComplete() As AssignedUnit.ReadyState

        'debug
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' The flag on the shared InitComplete component is reset to False on every
            ' InitComplete before the base class is called.
            My.Component.InitComplete.testSave = False

        Catch loExcept As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = CType(enuexceptionnumber.AU2x688014_InitComplete_Error, Integer)
            Trace.TraceError("Error : " & ex2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex2
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    Overloads Overrides Function PreTest() As AssignedUnit.ReadyState

        'debug
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try


        Catch loExcept As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = CType(enuexceptionnumber.AU2x688014_PreTest_Error, Integer)
            Trace.TraceError("Error : " & ex2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex2
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' PreTest only traces, so its ready state is entirely the base class's.
        Return MyBase.PreTest
    End Function

    Overloads Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        'debug
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The ByRef result is replaced with a new instance, so whatever object the caller passed
        ' in is discarded. The score comes from calling GetVariable("Bravo") on the page's "flash"
        ' member and converting the reply with CBool: a reply of "true" gives 100 and "false"
        ' gives 0. A reply CBool cannot convert throws, and the exception is wrapped as a
        ' Test_Error.
        Try

            'On instantie notre résultat
            result = New Client.Plugin.Interfaces.AssignedUnit.Result

            'On évalue le résultat
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            'On redéfini le message en fonction du résultat
            If result.Score = 0 Then
                ' The message follows the score: 0 gets the response text, and any other score
                ' (here only 100) gets the well-done text.
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch loExcept As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = CType(enuexceptionnumber.AU2x688014_Test_Error, Integer)
            Trace.TraceError("Error : " & ex2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex2
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Unlike the other phases, Test does not call the base class and always reports Ok once
        ' scoring succeeds. Its trace is closed with the extra "Ok" argument.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Overrides Function TestComplete() As AssignedUnit.ReadyState

        'debug
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Closes the container opened in PreInit; this must come after Test, which still reads
            ' from the page.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch loExcept As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            ex2.ErrorNumber = CType(enuexceptionnumber.AU2x688014_TestComplete_Error, Integer)
            Trace.TraceError("Error : " & ex2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex2
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

End Class
