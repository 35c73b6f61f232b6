' Runs one HTML-type assigned unit through the lifecycle phases of AssignedUnitModel. It shows an
' HTML container page and scores the learner from a value read back from that page. PreInit builds
' the page address from Paths and Resources, checks that the file exists and opens the shared
' container. Init points the container at the same address, Test reads the page's outcome, and
' TestComplete closes the container, so Init and Test rely on PreInit having run first and
' TestComplete must come after Test. Each phase wraps unexpected exceptions in a
' WindowsApplicationException carrying that phase's error number, while existing
' WindowsApplicationExceptions pass through unchanged.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1.Component

Friend Class AU2x688004
    Inherits AssignedUnitModel


#Region " Exception Number "
    ''' <summary>
    ''' Consecutive error numbers, one per phase, set on wrapped exceptions so a caller can tell
    ''' which phase failed; a WindowsApplicationException raised deeper keeps its own number.
    ''' </summary>
    Private Enum enuexceptionnumber

        'Numéros d'erreurs réservés pour l' UA 
        AU2x688004_PreInit_Error = 22493146
        AU2x688004_Init_Error = 22493147
        AU2x688004_InitComplete_Error = 22493148
        AU2x688004_PreTest_Error = 22493149
        AU2x688004_Test_Error = 22493150
        AU2x688004_TestComplete_Error = 22493151

    End Enum
#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            ' Reports the unit as HTML, which matches the HTML container that the phases below
            ' open, fill and close.
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

#End Region

#Region "Evenements Surchargés"

    ''' <summary>
    ''' Pré Initialisation
    ''' </summary>
    ''' <returns>Etat de la pré Initialisation</returns>
    ''' <remarks>Se produit lors du chargement du composant (avant tout affichage)</remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim loCommon As New Tools.Common()
        Dim emplacementfichier As String
        Dim result As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' The address joins the animated-units base URI, the reference string from resources
            ' and the container file name; Init rebuilds the identical address, so a change here
            ' must be mirrored there.
            emplacementfichier = loCommon.CombineUrl(Paths.BaseAnimatedAusUri, _
                Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName"))

            result = My.Component.PreInit.IsHtmlFileExist(emplacementfichier, Resources)
            ' Any state other than Ok is returned as is, which skips both the container setup and
            ' the base PreInit, so a missing page stops the unit before it is shown.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            ' Opens the container, titled from the unit's resources; the HtmlContainer used by
            ' Init and Test is the one set up by this call.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the class name and the PreInit number, then logged
            ' through Trace.TraceError before being raised.
            Dim _ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            _ex.ErrorNumber = enuexceptionnumber.AU2x688004_PreInit_Error
            Trace.TraceError("Error : " & _ex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw _ex
        End Try
        ' The base PreInit is reached only when the file check returned Ok and the container was
        ' opened.
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return (MyBase.PreInit())
    End Function

    ''' <summary>
    ''' Initilisation
    ''' </summary>
    ''' <returns>Etat de l'initialisation</returns>
    ''' <remarks>Se produit lors du chargement du composant (avant tout affichage)</remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim loCommon As New Tools.Common()
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Try
                ' Loads the page into the container that PreInit opened, using the same address
                ' that PreInit checked for existence.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(loCommon.CombineUrl(Paths.BaseAnimatedAusUri, _
                 Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))
            Catch ex As WindowsApplicationException
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim _ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                _ex.ErrorNumber = enuexceptionnumber.AU2x688004_Init_Error
                Trace.TraceError("Error : " & _ex.ToString)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Throw _ex
            End Try

        Finally

            ' Finally runs after success and after either rethrow, so the helper is released on
            ' every path.
            loCommon = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return (MyBase.Init())
    End Function

    ''' <summary>
    ''' Fin de l'initialisation
    ''' </summary>
    ''' <returns>Etat de la fin de l'initialisation</returns>
    ''' <remarks>Se produit lors du chargement du composant (avant tout affichage)</remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Clears the testSave flag on the component's InitComplete object before the base
            ' phase runs.
            My.Component.InitComplete.testSave = False
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim _ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            _ex.ErrorNumber = enuexceptionnumber.AU2x688004_InitComplete_Error
            Trace.TraceError("Error : " & _ex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw _ex
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return (MyBase.InitComplete())
    End Function

    ''' <summary>
    ''' Pré Test
    ''' </summary>
    ''' <returns>Etat du pré test</returns>
    ''' <remarks>Se produit lors du chargement du composant (avant tout affichage)</remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Apart from tracing and the shared exception handling, the result comes entirely from the
        ' base PreTest.
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim _ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            _ex.ErrorNumber = enuexceptionnumber.AU2x688004_PreTest_Error
            Trace.TraceError("Error : " & _ex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw _ex
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return (MyBase.PreTest())
    End Function

    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <param name="result">resultat</param>
    ''' <returns>Etat du post-test</returns>
    ''' <remarks>Se produit lors de la validation de activité</remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' The ByRef parameter is replaced by a new Result, so whatever the caller passed in is
            ' discarded and the caller receives this object.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result()
            ' Calls GetVariable on the page's "flash" element for "Bravo" and converts the reply
            ' with CBool: a reply of "True" gives a score of 100 and "False" gives 0. A reply that
            ' CBool cannot convert throws and is wrapped with the Test number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' Both messages come from the base resources: a score of 0 gets the response text and
            ' a score of 100 gets the well-done text.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim _ex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            _ex.ErrorNumber = enuexceptionnumber.AU2x688004_Test_Error
            Trace.TraceError("Error : " & _ex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw _ex
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Returns Ok directly without calling the base Test, so a wrong answer still yields an Ok
        ' state and the outcome travels only in result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Test Complete
    ''' </summary>
    ''' <returns>Etat du post-test</returns>
    ''' <remarks>Se produit lors de la validation de activité</remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Closes the container that PreInit opened; after this, the page can no longer be read
            ' by Test.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim _ex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            _ex.ErrorNumber = enuexceptionnumber.AU2x688004_TestComplete_Error
            Trace.TraceError("Error : " & _ex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw _ex
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return (MyBase.TestComplete())
    End Function

    ''' <summary>
    ''' Overloads hides the base Paths member by name; both accessors work on the inherited pioPaths
    ''' field, whose BaseAnimatedAusUri PreInit and Init use to build the page address.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

End Class
