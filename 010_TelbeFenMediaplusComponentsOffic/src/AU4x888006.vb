' The same HTML-based assigned unit flow as AU4x888005, with its own Guid and error numbers.
' PreInit checks that a page built from the base URI and two resource strings exists, then creates
' the container. Init loads that page. Test reads "Bravo" through the "flash" element and scores
' 100 or 0. TestComplete closes the container. Each phase traces its start and end, rethrows
' WindowsApplicationException as is, and wraps any other error with that phase's number.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports core = TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports pub = TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

Friend Class AU4x888006
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' Phase error numbers for wrapped exceptions; they are not consecutive, and each is distinct
    ''' from AU4x888005's range.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x888006_preinit_error = 64510643
        AU4x888006_init_error = 64510645
        AU4x888006_initcomplete_error = 64510646
        AU4x888006_pretest_error = 64510648
        AU4x888006_test_error = 64510650
        AU4x888006_testcomplete_error = 64510651
    End Enum

#End Region

#Region " Overrides "

    ''' <summary>
    ''' Marks the unit as HTML-based, in line with phases that work only through the HTML container.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' Accesseur vers l'Unité Alloué
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' Identifies this unit; each read builds an equal Guid from the same literal.
            Return New System.Guid("55F7BF86-8CB7-43d3-85DC-79AD06666A70")
        End Get
    End Property

#End Region

#Region " Propriétés "
    ''' <summary>
    ''' Shadows the base Paths to read pioPaths as this component's Paths, which provides
    ''' BaseAnimatedAusUri; an incompatible stored type makes CType throw.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return CType(pioPaths, Paths)
        End Get
        Set(ByVal Value As Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Phases de lancement"

#Region " PreInit "

    ''' <summary>
    ''' Returns the checker's non-Ok state unchanged when the page is missing, so the launch stops
    ''' without an exception.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Needed only to combine the URL; cleared in Finally on every exit path.
        Dim comAu As New AssignedUnits.Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Test l'existence du fichier html
            ' Si il existe le readystate sera egal à Ready sinon NotReady
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(comAu.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")), Resources)
            ' A non-Ok result skips container creation and MyBase.PreInit.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Instanciation du Html et assignation au composant principal
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x888006_preinit_error
            Trace.TraceError("Error : " & newEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx

        Finally
            comAu = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit
    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Points the container at the page, so PreInit must have returned Ok first.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim comAu As New AssignedUnits.Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            ' Définition du chemin du fichier Html
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(comAu.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x888006_init_error
            Trace.TraceError("Error : " & newEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx

        Finally
            ' Releases the helper on success and failure alike.
            comAu = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

#End Region

#Region " InitComplete "

    ''' <summary>
    ''' No work besides tracing and the shared error handling; the base state is returned.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x888006_initcomplete_error
            Trace.TraceError("Error : " & newEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function

#End Region

#End Region

#Region "Phases de Test"

#Region " PreTest "

    ''' <summary>
    ''' Empty phase kept for tracing; delegates to the base.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x888006_pretest_error
            Trace.TraceError("Error : " & newEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' Computes the score and message, then returns a fixed Ok instead of the base result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Always a fresh Result; a later exception leaves the caller with it only partly
            ' filled.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result

            ' Récupère le score
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)

            ' Récupère le message
            ' Selon le resultat du test 
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x888006_test_error
            Trace.TraceError("Error : " & newEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx

        End Try

        ' The "Ok" outcome is logged only on the success path.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' On arrete ici le lancement, le pushback bloque la progression du bouton suivant
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#End Region

#Region "Phases de Cloture"

#Region " TestComplete "

    ''' <summary>
    ''' Closes the container opened in PreInit; failures are wrapped with the TestComplete number.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' Deactivation et suppression du Html
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x888006_testcomplete_error
            Trace.TraceError("Error : " & newEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Returned only after the container closed cleanly.
        Return MyBase.TestComplete
    End Function

#End Region

#End Region

End Class
