Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions
Imports System.Runtime.InteropServices
Imports System.Windows.Automation
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint

''' -----------------------------------------------------------------------------
''' Class	: AU2x888006
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' 	Classe de type interactive
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
'''  09/07/2013	Creation
''' </history>
Friend Class AU2x888006
    Inherits AssignedUnitModel

#Region " Constantes "
    ' Mettre toutes les constantes type chaines et numeriques dans cette region

    ' Ces valeurs doivent être unique pour chaque classe
    Private Enum enuExceptionNumber         ' Ajouter ici un numéro unique pour chaque exception
        ''' <summary>
        ''' Codes run from &amp;H4714557 to &amp;H471455C, directly after the block of
        ''' AU2x888005, which ends at &amp;H4714556. Any code added here must stay inside this
        ''' block so numbers stay unique across classes.
        ''' </summary>
        AU2x888006_preinit_error = &H4714557       ' Erreur d'exécution dans la procedure de preinit
        AU2x888006_init_error = &H4714558         ' Erreur d'exécution dans la procedure d'init
        AU2x888006_initcomplete_error = &H4714559         ' Erreur d'exécution dans la procedure d'initcomplete
        AU2x888006_pretest_error = &H471455A         ' Erreur d'exécution dans la procedure de pretest
        AU2x888006_test_error = &H471455B         ' Erreur d'exécution dans la procedure de test
        AU2x888006_testcomplete_error = &H471455C       ' Erreur d'exécution dans la procedure de testcomplete
    End Enum
#End Region

#Region " Proprietes "
    ' Mettre toutes les proprietes et procedures propres à la classe dans cette region

    ' Remplacer Overrides par Overridable si l'on souhaite surcharger cette valeur
    ' dasn la classe héritant de la classe courante.
    Public Overrides ReadOnly Property Type As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    ' Remplacer Overrides par Overridable si l'on souhaite surcharger cette valeur
    ' dasn la classe héritant de la classe courante.
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' Nothing on a Guid structure gives its default value, not a null reference, so
            ' callers cannot test this property for null.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' PreInit and Init both read BaseAnimatedAusUri through this property, so Paths must be
    ''' assigned before either phase runs.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Methodes "
    ' Mettre toutes les procedures et fonctions propres à la classe dans cette region

#Region " Methodes de l'interface Assigned Units "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Procedure de debut de traitement
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	09/07/2013	Creé
    ''' </history>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Checks that the exercise page exists before opening the container, so a missing file
        ' stops the unit here rather than later in Init.
        Dim ofcTools As New Tools.Common
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim result As AssignedUnit.ReadyState
        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'AnimatedComponent Branch patch
            Dim urlHtml As String = ofcTools.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName"))
            ' This URL must be built from the same three parts as the one in Init, or the file
            ' checked here is not the file loaded there.
            result = My.Component.PreInit.IsHtmlFileExist(urlHtml, Resources)
            ' On any state other than Ok, the container is never opened and MyBase.PreInit is
            ' skipped. The caller gets the check's state unchanged.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            ' The container opened here is closed in TestComplete.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch ex As WindowsApplicationException
            ' An exception already of this type is rethrown untouched so its own error number
            ' survives. Only other exceptions are wrapped with this class's code. Every phase
            ' follows this pattern, and each exit path calls FinTrace to match DebutTrace.
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x888006_preinit_error
            Trace.TraceError("Error : " & wae.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        Finally
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Procedure d'initialisation de la classe
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	09/07/2013	Creé
    ''' </history>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' Loads into the container opened in PreInit the same page whose existence PreInit
        ' checked.
        Dim ofcTools As New Tools.Common
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(ofcTools.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))
        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x888006_init_error
            Trace.TraceError("Error : " & wae.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ofcTools = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Procedure de fin d'initialisation de la classe
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	09/07/2013	Creé
    ''' </history>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            My.Component.InitComplete.testSave = False

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x888006_initcomplete_error
            Trace.TraceError("Error : " & wae.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        Finally
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Procedure de fin d'initialisation du test
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	09/07/2013	Creé
    ''' </history>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x888006_pretest_error
            Trace.TraceError("Error : " & wae.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        Finally
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Initialisation du test
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	09/07/2013	Creé
    ''' </history>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Scoring is all or nothing: a true answer gives 100 and anything else gives 0.
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' A new Result replaces whatever the caller passed in, so no earlier score or
            ' message carries over.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result
            ' Reads the animation's Bravo variable through the container. A Nothing return
            ' converts to False and scores 0. A value CBool cannot convert throws and is
            ' reported with the test error code.
            Dim reponse As Boolean = CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo"))
            result.Score = If(reponse, 100, 0)
            ' The message depends on the score, so any nonzero score would get the well-done
            ' text if other score values were ever allowed.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch wae As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x888006_test_error
            Trace.TraceError("Error : " & wae.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        Finally
        End Try

        ' Ok is returned for both scores, because pass or fail travels in result and not in
        ' the ready state.
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        'Flag sur terminé
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Procedure de fin de test
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	09/07/2013	Creé
    ''' </history>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        ' Closes the container opened in PreInit. A failure here is reported with the
        ' testcomplete code.
        Try
            'Fermer le container
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x888006_testcomplete_error
            Trace.TraceError("Error : " & wae.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        Finally

        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

End Class
