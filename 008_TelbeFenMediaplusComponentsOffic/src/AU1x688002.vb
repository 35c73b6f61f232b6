' Drives one HTML-based assigned unit through the base class's phase methods, each bracketed by
' DebutTrace and FinTrace calls. PreInit runs initAU, checks that the HTML file built from
' BaseAnimatedAusUri and two resource strings exists, and calls InitHtmlContainer. Init points
' ApplicationManager.HtmlContainer at that same URL. Test reads a "Bravo" variable through the
' container to score 100 or 0 with a matching message, and TestComplete calls CloseHtmlContainer.
' In each phase a WindowsApplicationException passes through unchanged, while any other exception
' is wrapped in a new one carrying that phase's number from enuexceptionnumber.
#Region " Options / Imports "

Option Explicit On
Option Infer Off
Option Strict On

#End Region

#Region " Imports "

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools

#End Region

''' <summary>
''' Assigned unit 1e688002. Version compliante avec le composant de modélisation 1.0.
''' </summary>
''' <remarks>Le composant de modélisation est basé sur la dll Interfaces du Framework 1.0.</remarks>
Friend Class AU1x688002
    Inherits AssignedUnitModel

#Region " Enums "

    ''' <summary>
    ''' There is one error number per phase. It is set as ErrorNumber only when a phase wraps an
    ''' exception that is not already a WindowsApplicationException.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU1x688002_preinit_error = 44507351
        AU1x688002_init_error = 44507352
        AU1x688002_initcomplete_error = 44507353
        AU1x688002_pretest_error = 44507354
        AU1x688002_test_error = 44507355
        AU1x688002_testcomplete_error = 44507356
    End Enum

#End Region

#Region " Fields "

    ''' <summary>
    ''' PreInit uses this to build the HTML file URL. Init builds the same URL with its own local
    ''' instance instead.
    ''' </summary>
    Private common As New Tools.Common

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Guid = Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with a typed view over pioPaths. The getter's CType raises
    ''' InvalidCastException if pioPaths holds an object that cannot convert to Component.Paths.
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

#Region " Functions / Sub Base "

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            Dim returnValue As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' A non-Ok state from initAU is returned at once, so the file check and container
            ' setup are skipped.
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return returnValue
            End If

            ' The URL joins the base animated URI with the Var_AnimComp_Reference and
            ' HtmlContainer_FileName resources. Init builds its content path from the same three
            ' parts, so a change here must be mirrored there.
            Dim referencedHtmlFile As String = common.CombineUrl(CType(Paths, Client.Plugin.Interfaces.V1.Component.Paths).BaseAnimatedAusUri, My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName"))
            ' A non-Ok result here also stops PreInit before InitHtmlContainer, and that state is
            ' returned instead of the base result.
            returnValue = My.Component.PreInit.IsHtmlFileExist(referencedHtmlFile)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return returnValue
            My.Component.ApplicationManager.InitHtmlContainer(My.Component.Resources.AuResources.Title)
        Catch ex As WindowsApplicationException
            ' An exception already of this type is rethrown as it is, so it keeps its own error
            ' number and is not wrapped twice.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' tagged with the preinit number. It is logged through Trace.TraceError before being
            ' thrown.
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            appEx.ErrorNumber = CInt(enuexceptionnumber.AU1x688002_preinit_error)
            Trace.TraceError("Error : " & appEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw appEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' This line is reached only when both checks returned Ok, and the final state then comes
        ' from the base class.
        Return MyBase.PreInit
        'REM Nothing else to do, so no code added.
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' This local shadows the class field of the same name, so Init never touches the field.
        Dim common As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            ' The inner Try does the rethrow-or-wrap work, while the outer Finally clears the
            ' local on both success and failure.
            Try
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(common.CombineUrl(CType(Paths, Client.Plugin.Interfaces.V1.Component.Paths).BaseAnimatedAusUri, My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")))
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw
            Catch ex As Exception
                Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
                appEx.ErrorNumber = CInt(enuexceptionnumber.AU1x688002_init_error)
                Trace.TraceError("Error : " & appEx.ToString())
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw appEx
            End Try
            'REM Nothing else to do, so no code added.
        Finally
            common = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        ' The Try block is empty, so neither catch can be reached from it and the base
        ' InitComplete result is returned.
        Try
            'REM Nothing happens here.
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            appEx.ErrorNumber = CInt(enuexceptionnumber.AU1x688002_initcomplete_error)
            Trace.TraceError("Error : " & appEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw appEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        ' As in InitComplete, nothing runs inside the Try and the base PreTest result is returned.
        Try
            'REM Nothing specific happens here, so no code is added.
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            appEx.ErrorNumber = CInt(enuexceptionnumber.AU1x688002_pretest_error)
            Trace.TraceError("Error : " & appEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw appEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest
        'REM Nothing else to do, so no code added.
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            ' A new Result replaces whatever object the caller passed in by reference.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result

            ' CBool is required under Option Strict because InvokeMember returns an Object. For
            ' example, a returned "true" gives True and a score of 100, and anything converting to
            ' False gives 0. A value CBool cannot convert raises an exception that is wrapped with
            ' the test number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' The message follows the score: 0 selects Html_Response_A_AnimComp and 100 selects
            ' Html_WellDone_AnimComp, both read through GetBaseStringValue.
            If result.Score = 0 Then
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            appEx.ErrorNumber = CInt(enuexceptionnumber.AU1x688002_test_error)
            Trace.TraceError("Error : " & appEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw appEx
        End Try

        ' Unlike the other phases, Test ends by returning a new Ok state rather than the base
        ' result, whatever the score.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            ' Closes the container that PreInit set up with InitHtmlContainer. The base
            ' TestComplete result is returned only if this call succeeds.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            appEx.ErrorNumber = CInt(enuexceptionnumber.AU1x688002_testcomplete_error)
            Trace.TraceError("Error : " & appEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw appEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

End Class
