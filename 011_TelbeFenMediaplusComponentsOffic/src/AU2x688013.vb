' Runs one HTML-based assigned unit through the lifecycle phases inherited from AssignedUnitModel:
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit builds a URL from
' Paths.BaseAnimatedAusUri and two resource strings, checks that the HTML file exists and opens an
' HTML container titled with Resources.Title. Init loads that same URL into
' ApplicationManager.HtmlContainer, Test scores the learner from a variable read out of that
' container, and TestComplete closes it. Each phase lets WindowsApplicationException pass through
' unchanged, and wraps, logs and rethrows any other exception with that phase's error number,
' closing the trace on every exit path.
#Region "Imports"
Imports xlPP = Microsoft.Office.Interop.PowerPoint
#End Region

Friend Class AU2x688013
    Inherits AssignedUnitModel

#Region "Enumerations"
    ''' --------------------*/
    ''' <date>2009-11-11</date>
    '''<summary>
    ''' Enumeration dans laquelle on liste les numéros d'exceptions.
    ''' On exprime le numéro sous forme décimale.
    ''' Cacher les éléments qui sont internes pour 2 raisons :
    ''' Ne pas créer de confusion avec la classe Phase qui possède une enumération équivalente
    ''' Les propriétés doivent être utilisées pour lire ces valeurs.
    ''' </summary>
    ''' --------------------*/
    Private Enum enuexceptionnumber
        ''' <summary>
        ''' Consecutive decimal codes, one per lifecycle phase. Each one is set on the wrapping
        ''' exception only by the generic catch block of its own phase, so the number identifies
        ''' which phase failed.
        ''' </summary>
        AU2x688013_PreInit_Error = 22493200
        AU2x688013_Init_Error = 22493201
        AU2x688013_InitComplete_Error = 22493202
        AU2x688013_PreTest_Error = 22493203
        AU2x688013_Test_Error = 22493204
        AU2x688013_TestComplete_Error = 22493205
    End Enum
#End Region 'Enumerations

#Region "Properties"
    ''' --------------------*/
    ''' <Method>Type</Method>
    ''' <Version>1.0</Version>
    ''' <date>10/07/2011</date>
    '''<summary>
    ''' Retourne le type de l'unité assignée
    ''' On retourne un HtmlContainer
    ''' </summary>
    ''' --------------------*/
    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            ' On retourne un HtmlContainer
            Return enuAuType.Html
        End Get
    End Property

    ''' --------------------*/
    ''' <date>2009-11-16</date>
    '''<summary>
    ''' Obtenir le Guid
    ''' </summary>
    ''' <return>Le guid de la classe</return>
    ''' --------------------*/
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' --------------------*/
    '''<summary>
    ''' Chemins du composant
    ''' </summary>
    ''' --------------------*/
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths
        Get
            ' Reads and writes the inherited pioPaths field, so this typed view and the base class
            ' share one value. CType passes Nothing through as Nothing, and raises
            ' InvalidCastException if the field holds an object of another type.
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Public Subs"
    ''' --------------------*/
    ''' <class>AU2x688013</class>
    ''' <Method>PreInit</Method>
    ''' <Overloads>Public overrides Function</Overloads>
    ''' <Version>1.0.1</Version>
    ''' <date>2005-04-07</date>
    '''<summary>
    ''' PreInit
    ''' </summary>
    ''' --------------------*/
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim commonComponent As New Tools.Common()


        'début de trace
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' Base URI plus the reference segment and the file name, both taken from resources.
            ' Init rebuilds the URL from the same three parts, so PreInit checks exactly the file
            ' that Init later loads.
            Dim url As String = commonComponent.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")})
            Dim enuReady As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(url, Resources)
            ' When the file check reports anything other than Ok, that state goes straight back to
            ' the caller. The container is not opened and MyBase.PreInit is not reached, so the
            ' trace is closed here first.
            If enuReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReady
            End If
            ' Creates the container that Init, Test and TestComplete later reach through
            ' ApplicationManager.HtmlContainer.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch ew As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            'Log Exception and throw
            Dim ea As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            ' The phase-specific code lets a caller tell a PreInit failure apart from the other
            ' phases, since the message text is nearly identical in every phase.
            ea.ErrorNumber = enuexceptionnumber.AU2x688013_PreInit_Error
            Trace.TraceError("Error : " & ea.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ea
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Only on the success path is the base implementation's ready state returned.
        Return MyBase.PreInit()

    End Function

    ''' --------------------*/
    ''' <date>2009-11-16</date>
    '''<summary>
    ''' Init
    ''' </summary>
    ''' --------------------*/
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim commonComponent As New Tools.Common()

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' This points the container created in PreInit at the page. If PreInit was skipped or
            ' returned early, HtmlContainer may not be ready for this call.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(commonComponent.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")}))

        Catch ew As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            'Log Exception and throw
            Dim ea As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            ea.ErrorNumber = enuexceptionnumber.AU2x688013_Init_Error
            Trace.TraceError("Error : " & ea.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ea
        Finally
            ' Runs on success and on both catch paths, before the final trace or the rethrow.
            commonComponent = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' --------------------*/
    ''' <date>2009-11-16</date>
    '''<summary>
    ''' InitComplete
    ''' </summary>
    ''' --------------------*/
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Setting InitComplete.testSave to False is the only work of this phase before it
            ' defers to the base class.
            My.Component.InitComplete.testSave = False
        Catch ew As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            'Log Exception and throw
            Dim ea As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            ea.ErrorNumber = enuexceptionnumber.AU2x688013_InitComplete_Error
            Trace.TraceError("Error : " & ea.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ea
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' --------------------*/
    ''' <date>2009-11-16</date>
    '''<summary>
    ''' PreTest
    ''' </summary>
    ''' --------------------*/
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try


        Catch ew As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            'Log Exception and throw
            Dim ea As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            ea.ErrorNumber = enuexceptionnumber.AU2x688013_PreTest_Error
            Trace.TraceError("Error : " & ea.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ea
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' --------------------*/
    ''' <date>2009-11-16</date>
    '''<summary>
    ''' Test
    ''' On récupère la valeur 
    ''' </summary>
    ''' --------------------*/
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' Because result is ByRef, the caller's reference is replaced before anything can
            ' fail. If the InvokeMember call then throws, the caller is left holding a fresh
            ' Result with no score or message set.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result
            ' The page element named "flash" is asked for its "Bravo" variable, and CBool turns
            ' the returned value into pass or fail. For example, "true" or 1 gives 100, while
            ' "false", 0 or Nothing gives 0. A value CBool cannot convert, such as "abc", raises
            ' InvalidCastException, which is wrapped as a Test error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' The score is only ever 0 or 100, so testing for 0 is enough to pick the feedback
            ' message.
            If result.Score = 0 Then
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ew As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            'Log Exception and throw
            Dim ea As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            ea.ErrorNumber = enuexceptionnumber.AU2x688013_Test_Error
            Trace.TraceError("Error : " & ea.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ea
        End Try
        ' Unlike the other phases, this closing trace carries an "Ok" outcome.
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test always reports Ok on success and does not call MyBase.Test. Pass or fail travels
        ' only through result.Score.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' --------------------*/
    ''' <date>2009-11-16</date>
    '''<summary>
    ''' TestComplete
    ''' </summary>
    ''' --------------------*/
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' This closes the container that PreInit opened, so it is the last phase that uses
            ' HtmlContainer.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ew As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            'Log Exception and throw
            Dim ea As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            ea.ErrorNumber = enuexceptionnumber.AU2x688013_TestComplete_Error
            Trace.TraceError("Error : " & ea.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ea
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete state is returned only after the container has been closed without
        ' error.
        Return MyBase.TestComplete()
    End Function

#End Region 'Public Subs

End Class 'AU2x688013
