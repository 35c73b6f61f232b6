' Runs one HTML-based assigned unit through its lifecycle phases: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. PreInit sets up the Office component from the unit's resources,
' checks that the shared HTML container file exists and calls InitHtmlContainer. Init then points
' HtmlContainer at that same file, Test reads a variable from the hosted content to score the
' user, and TestComplete closes the container, so the calls follow that order. Every phase pairs
' start and end trace calls and converts unexpected exceptions into WindowsApplicationException
' tagged with that phase's error number.
#Region "Import"
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports eMa = TelbeFen.Mediaplus.Components.Office.V2013.Outlook
Imports Aum = TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports VB = Microsoft.VisualBasic
#End Region


''' <summary>
''' AU Test Compréhension Animée (7x688003)
''' </summary>
Friend Class AU7x688003
    Inherits AssignedUnitModel

#Region "Enums"
    ''' <summary>
    ''' One error number per lifecycle phase, from 42506821 for PreInit to 42506826 for
    ''' TestComplete; each is stamped on the wrapped exception so a logged error shows which phase
    ''' failed.
    ''' </summary>
    Private Enum enuexceptionnumber As Integer
        AU7x688003_PreInit_Error = 42506821
        AU7x688003_Init_Error = 42506822
        AU7x688003_InitComplete_Error = 42506823
        AU7x688003_PreTest_Error = 42506824
        AU7x688003_Test_Error = 42506825
        AU7x688003_TestComplete_Error = 42506826
    End Enum
#End Region

#Region "Vars"
    Private userParameters As New Tools.UserParameters
#End Region

#Region "Propriétés"

#Region "Surcharge de base"
    ''' <summary>
    ''' Type d'AU ( WMV, FLV, HTML, OTHER )
    ''' </summary>
    Overrides ReadOnly Property Type As enuAuType
        Get
            ' Tells the base model and its callers that this unit is rendered as HTML content.
            Return enuAuType.Html
        End Get
    End Property
    ''' <summary>
    ''' Guid de l'AU
    ''' </summary>
    ''' <returns>Guid de l'AU</returns>
    Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property
    ''' <summary>
    ''' Paths
    ''' </summary>
    ''' <value>Paths</value>
    ''' <returns>Paths</returns>
    Protected Shadows Property Paths As eMa.Component.Paths
        Get
            ' Shadows re-exposes the base Paths with the eMa.Component.Paths type; reads and
            ' writes go straight to MyBase, so both views share one stored value.
            Return MyBase.Paths
        End Get
        Set(value As eMa.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property
#End Region

#End Region

#Region "Fonctions Standards"
    ''' <summary>
    ''' Préinitialisation de la classe
    ''' </summary>
    ''' <returns>Statu de la pré-initialisation de l'AU</returns>
    Public Overrides Function PreInit() As ReadyState
        ' Local helper used only to build the container URL below.
        Dim CommonTools As New Tools.Common
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim result As ReadyState
        Dim HtmlFile As String
        Try
            'Initialisation de la DLL Office
            result = My.Component.PreInit.initAU(Me.Resources)
            ' A non-Ok state from the Office component setup is handed back unchanged, and the
            ' HTML checks are skipped.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            'Initialisation des fichiers HTML comuns
            HtmlFile = CommonTools.CombineUrl(Paths.BaseAnimatedAusUri, My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName"))
            ' HtmlFile joins BaseAnimatedAusUri, the Var_AnimComp_Reference resource and the
            ' HtmlContainer_FileName resource, in that order; a non-Ok result stops PreInit before
            ' the container is loaded.
            result = My.Component.PreInit.IsHtmlFileExist(HtmlFile)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If
            ' Chargement du HTML dans la webBrowser
            My.Component.ApplicationManager.InitHtmlContainer(My.Component.Resources.AuResources.Title)
        Catch ex As WindowsApplicationException
            ' Exceptions already of the application type are rethrown with Throw so their stack
            ' and existing error number are kept.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException, which gets the PreInit number and is logged before
            ' being thrown.
            Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wEx.ErrorNumber = enuexceptionnumber.AU7x688003_PreInit_Error
            Trace.TraceError("Error : " & wEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit runs only once every local step has succeeded, and its state is what
        ' the caller receives.
        Return MyBase.PreInit()
    End Function
    ''' <summary>
    ''' Initialisation de la classe
    ''' </summary>
    ''' <returns>Retour de l'initialisation de la classe</returns>
    Public Overrides Function Init() As ReadyState
        'Pour déclarer des objets qui ne seront utilisés que dans cette fonction et seront libérés à la fin 
        Dim CommonTools As New Tools.Common
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' The inner Try wraps errors the same way as in PreInit, and the outer Finally clears
            ' CommonTools on both the success and the failure path.
            Try
                '------------------------------------------------------
                ' Chargement du HTML dans la webBrowser
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(CommonTools.CombineUrl(Paths.BaseAnimatedAusUri, My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")))
            Catch ex As WindowsApplicationException
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                wEx.ErrorNumber = enuexceptionnumber.AU7x688003_Init_Error
                Trace.TraceError("Error : " & wEx.ToString)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw wEx
            End Try
        Finally
            CommonTools = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The result of the base Init is returned after local setup.
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' VBScriptInitComplete de l'AU
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wEx.ErrorNumber = enuexceptionnumber.AU7x688003_InitComplete_Error
            Trace.TraceError("Error : " & wEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' The outcome of this phase comes from the base InitComplete.
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Uses the same trace and wrap pattern as the other phases, and its result comes from the base
    ''' PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wEx.ErrorNumber = enuexceptionnumber.AU7x688003_PreTest_Error
            Trace.TraceError("Error : " & wEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw wEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Aum.Result) As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' The ByRef result is replaced with a new object, so any value the caller passed in is
            ' discarded.
            result = New Aum.Result
            ' Asks the element named "flash" for its "Bravo" variable through GetVariable and
            ' converts the reply with CBool. A reply CBool reads as True gives 100 and anything
            ' read as False gives 0; a reply CBool cannot convert throws and is wrapped with the
            ' Test error number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' The message depends only on the score: 0 selects the answer-explanation text and 100
            ' selects the well-done text, both read with GetBaseStringValue.
            If (result.Score = 0) Then
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wEx.ErrorNumber = enuexceptionnumber.AU7x688003_Test_Error
            Trace.TraceError("Error : " & wEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Returns Ok on its own, without calling the base Test, whatever the score; pass or fail
        ' is carried only by result.Score and result.Message.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
    ''' <summary>
    ''' VBScriptTestComplete de l'AU
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Closes the container that Init and Test used, which makes this the last phase that
            ' touches it.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wEx.ErrorNumber = enuexceptionnumber.AU7x688003_TestComplete_Error
            Trace.TraceError("Error : " & wEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw wEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' After the container is closed, the base TestComplete decides the returned state.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
