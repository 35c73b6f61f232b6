' Two assigned units show HTML content in a shared container and grade the learner from a value
' read back out of it. Both classes run the same code and differ only in their class names and
' exception numbers. PreInit checks that the HTML file exists and asks ApplicationManager to
' initialize the container. Init points the container at that same file, Test reads a member from
' it to score 100 or 0, and TestComplete closes it. Each phase is wrapped in DebutTrace/FinTrace
' and turns unexpected exceptions into a WindowsApplicationException that carries a number for
' that phase.
Imports TelbeFen
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Common
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.Common
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

''' <summary>
''' Affichage d'une page HTML
''' </summary>
Class AU4x888011
    Inherits AssignedUnitModel

    ''' <summary>
    ''' One error number per lifecycle phase is set on the wrapped exception, so a logged error
    ''' shows which phase of this class failed. None of them repeats a number used by AU4x888012.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x888011_preinit_error = 64510704
        AU4x888011_init_error = 64510705
        AU4x888011_initcomplete_error = 64510706
        AU4x888011_pretest_error = 64510707
        AU4x888011_test_error = 64510709
        AU4x888011_testcomplete_error = 64510711
    End Enum

#Region "AU propertys"

    ''' <summary>
    ''' Both classes in this file report the Html unit type.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' Both classes return this same empty value, so Guid alone does not tell them apart.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Typed view over pioPaths, which is not declared in this class. If pioPaths holds another
    ''' type, CType throws InvalidCastException, and in PreInit or Init the generic handler wraps
    ''' that error with the phase number.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Methods"

    ''' <summary>
    ''' contrôle si le fichier HTML du composant est dans le répertoire
    ''' Si OK initialise le control HTML
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Holds the result of the existence check. When it is not Ok it is returned as is, so the
        ' caller gets the check's state instead of the base result.
        Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Used only to combine the file URL, and cleared in Finally.
        Dim oCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        ' Every exit path calls FinTrace exactly once: the early return, both catch blocks, and
        ' the normal end of the method.
        Try
            ' Vérificaiton de la présence du fichier HTML.
            readyState = My.Component.PreInit.IsHtmlFileExist(oCommon.CombineUrl(Paths.BaseAnimatedAusUri, _
                    Resources.GetStringValue("Var_AnimComp_Reference"), _
                    Resources.GetStringValue("HtmlContainer_FileName")), Me.Resources)

            ' Any state other than Ok ends the phase here. The container is not initialized and
            ' MyBase.PreInit is not called.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Le fichier HTML n'est pas présent dans le répertoire.
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                ' FinTrace has already run on the line above, and the Finally block still clears
                ' oCommon on this early return.
                Return readyState            ' Le fichier HTML n'est pas présent dans le répertoire.
            End If

            ' Si le fichier Html est présent alors ont initialise le Container HTML
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch oJALRALOREx As WindowsApplicationException
            ' This handler comes before the one for Exception, so a WindowsApplicationException
            ' that already has its own number is rethrown unchanged. If the order were swapped, it
            ' would be wrapped again under the preinit number.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Renvoyer l'exception au client
            Throw
        Catch oEx As Exception
            ' Wraps any other failure and keeps it as the inner exception, for example a
            ' NullReferenceException when Paths is Nothing.
            Dim oExGen As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oEx)
            oExGen.ErrorNumber = enuExceptionNumber.AU4x888011_preinit_error

            ' The error is logged before it is thrown, so it reaches the trace output whatever the
            ' caller does with it.
            Trace.TraceError("Error : " & oExGen.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw oExGen
        Finally
            ' Runs on every exit, including the early return and both rethrows.
            oCommon = Nothing
        End Try
        ' Reached only when the file check returned Ok and InitHtmlContainer did not throw.
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' The base result becomes the phase result. It sits outside the Try, so an exception from
        ' the base class is not wrapped.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' intégration du contenu HTML dans dans le conteneur HTML
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' CombineUrl gets the same three parts as in PreInit, so the container loads the file
        ' whose existence PreInit checked. If one call changes, the other must change with it.
        Dim oCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        ' Nothing here checks the file or the container again, so Init depends on PreInit having
        ' returned Ok before it.
        Try

            ' Appel de la méthode de mise en place du contetn du Container HTML
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(oCommon.CombineUrl(Paths.BaseAnimatedAusUri, _
                Resources.GetStringValue("Var_AnimComp_Reference"), _
                Resources.GetStringValue("HtmlContainer_FileName")))

        Catch oJALRALOREx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch oEx As Exception
            Dim oExGen As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            oExGen.ErrorNumber = enuExceptionNumber.AU4x888011_init_error

            Trace.TraceError("Error : " & oExGen.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw oExGen
        Finally
            oCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        ' Called only after the content path was set without error.
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Adds tracing and error-number mapping around MyBase.InitComplete.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

        Catch oJALRALOREx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch oEx As Exception
            Dim oExGen As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            ' The message text is the same one Init uses, so only the number tells an InitComplete
            ' failure from an Init failure.
            oExGen.ErrorNumber = enuExceptionNumber.AU4x888011_initcomplete_error
            Trace.TraceError("Error : " & oExGen.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw oExGen
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        ' Outside the Try, so exceptions from the base class pass through without the initcomplete
        ' number.
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Same shape as InitComplete, with the pretest number.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

        Catch oJALRALOREx As WindowsApplicationException
            ' Renvoyer l'exception au client
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch oEx As Exception
            Dim oExGen As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oEx)
            oExGen.ErrorNumber = enuExceptionNumber.AU4x888011_pretest_error
            Trace.TraceError("Error : " & oExGen.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw oExGen
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' Outside the Try, so exceptions from the base class are not wrapped.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' The ByRef result is always replaced by a new object, so anything the caller passed in is
    ''' discarded.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' The value from InvokeMember goes through CBool. A value that converts to True gives
        ' Score 100, and one that converts to False, including Nothing, gives 0. A value CBool
        ' cannot convert throws InvalidCastException, which is wrapped with the test number.
        Try
            ' Test de la variable.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result

            ' Evaluation de la note
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", _
                            "GetVariable", "Bravo")), 100, 0)

            ' Génération du message selon le score
            If result.Score = 0 Then
                ' A score of 0 selects this message. The only other possible score is 100, which
                ' takes the Else branch.
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                ' Taken only for Score 100.
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch oJALRALOREx As WindowsApplicationException
            ' Renvoyer l'exception au client
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch oEx As Exception
            Dim oExGen As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oEx)
            oExGen.ErrorNumber = enuExceptionNumber.AU4x888011_test_error
            Trace.TraceError("Error : " & oExGen.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw oExGen
        End Try
        ' Only the success path passes "Ok" to FinTrace, so the trace shows which calls finished
        ' with a score.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' Returns Ok without calling MyBase.Test, so the grade reaches the caller only through
        ' result.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)


    End Function

    ''' <summary>
    ''' Closes the container that PreInit initialized before handing over to the base class.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        ' If closing throws, the method exits through a catch block and MyBase.TestComplete is not
        ' called.
        Try

            ' Fermeture du conteneur HTML
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch oJALRALOREx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch oEx As Exception
            Dim oExGen As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oEx)
            oExGen.ErrorNumber = enuExceptionNumber.AU4x888011_testcomplete_error
            Trace.TraceError("Error : " & oExGen.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw oExGen
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Outside the Try, so base-class exceptions keep their own type.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class

''' <summary>
''' Affichage d'une vidéoà partir d'un fichier HTML
''' </summary>
Class AU4x888012
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Numbers for the phases of AU4x888012. They differ from those of AU4x888011, so traces can
    ''' separate two classes whose code is otherwise the same.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x888012_preinit_error = 64510716
        AU4x888012_init_error = 64510718
        AU4x888012_initcomplete_error = 64510720
        AU4x888012_pretest_error = 64510721
        AU4x888012_test_error = 64510723
        AU4x888012_testcomplete_error = 64510724
    End Enum

#Region "AU propertys"

    ''' <summary>
    ''' Same type as AU4x888011.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' Same value as AU4x888011.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Same cast over pioPaths as in AU4x888011, with the same InvalidCastException case.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Methods"

    ''' <summary>
    ''' contrôle si le fichier HTML du composant est dans le répertoire
    ''' Si OK initialise le control HTML
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' When the check is not Ok, it is returned unchanged as the phase result.
        Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        ' The file URL built here must match the one in Init below.
        Try
            ' Vérificaiton de la présence du fichier HTML.
            readyState = My.Component.PreInit.IsHtmlFileExist(oCommon.CombineUrl(Paths.BaseAnimatedAusUri, _
                    Resources.GetStringValue("Var_AnimComp_Reference"), _
                    Resources.GetStringValue("HtmlContainer_FileName")), Me.Resources)

            ' A non-Ok state skips container initialization and the base call.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Le fichier HTML n'est pas présent dans le répertoire.
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                ' The trace was closed on the line above, and Finally still runs.
                Return readyState            ' Le fichier HTML n'est pas présent dans le répertoire.
            End If

            ' Si le fichier Html est présent alors ont initialise le Container HTML
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch oJALRALOREx As WindowsApplicationException
            ' Comes before the Exception handler so already numbered errors are not wrapped again.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Renvoyer l'exception au client
            Throw
        Catch oEx As Exception
            ' Other failures are wrapped, with the original kept as the inner exception.
            Dim oExGen As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oEx)
            oExGen.ErrorNumber = enuExceptionNumber.AU4x888012_preinit_error

            Trace.TraceError("Error : " & oExGen.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw oExGen
        Finally
            ' Runs on every exit path.
            oCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Base result returned. Its exceptions are outside the Try.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' intégration du contenu HTML dans dans le conteneur HTML
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' CombineUrl gets the same parts as in PreInit, so the container opens the file that was
        ' checked.
        Dim oCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        ' Relies on PreInit having returned Ok, since neither the file nor the container is
        ' checked again here.
        Try


            ' Appel de la méthode de mise en place du contetn du Container HTML
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(oCommon.CombineUrl(Paths.BaseAnimatedAusUri, _
                Resources.GetStringValue("Var_AnimComp_Reference"), _
                Resources.GetStringValue("HtmlContainer_FileName")))

        Catch oJALRALOREx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch oEx As Exception
            Dim oExGen As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            oExGen.ErrorNumber = enuExceptionNumber.AU4x888012_init_error

            Trace.TraceError("Error : " & oExGen.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw oExGen
        Finally
            oCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        ' Reached only after SetContentPath succeeded.
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Only tracing and error mapping around the base call.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

        Catch oJALRALOREx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch oEx As Exception
            Dim oExGen As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            oExGen.ErrorNumber = enuExceptionNumber.AU4x888012_initcomplete_error
            Trace.TraceError("Error : " & oExGen.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw oExGen
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        ' Outside the Try, so base-class exceptions are not wrapped.
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Same pattern as InitComplete, with the pretest number.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

        Catch oJALRALOREx As WindowsApplicationException
            ' Renvoyer l'exception au client
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch oEx As Exception
            Dim oExGen As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oEx)
            oExGen.ErrorNumber = enuExceptionNumber.AU4x888012_pretest_error
            Trace.TraceError("Error : " & oExGen.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw oExGen
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' Exceptions from the base class pass through unwrapped.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' The ByRef result is always replaced by a new instance.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' CBool of the invoked member decides the score: a value that converts to True gives 100,
        ' and False or Nothing gives 0. A value that cannot be converted ends up wrapped with the
        ' test number.
        Try
            ' Test de la variable.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result

            ' Evaluation de la note
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", _
                            "GetVariable", "Bravo")), 100, 0)

            ' Génération du message selon le score
            If result.Score = 0 Then
                ' Score 0 gets this message. Score 100 takes the Else branch.
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch oJALRALOREx As WindowsApplicationException
            ' Renvoyer l'exception au client
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch oEx As Exception
            Dim oExGen As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oEx)
            oExGen.ErrorNumber = enuExceptionNumber.AU4x888012_test_error
            Trace.TraceError("Error : " & oExGen.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw oExGen
        End Try
        ' "Ok" marks a scored run in the trace.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' MyBase.Test is not called, so the score travels only in result.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)


    End Function

    ''' <summary>
    ''' Closes the container before the base TestComplete.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        ' A failure while closing skips the base call.
        Try

            ' Fermeture du conteneur HTML
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch oJALRALOREx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch oEx As Exception
            Dim oExGen As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oEx)
            oExGen.ErrorNumber = enuExceptionNumber.AU4x888012_testcomplete_error
            Trace.TraceError("Error : " & oExGen.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw oExGen
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Outside the Try, so base-class exceptions are not wrapped.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
