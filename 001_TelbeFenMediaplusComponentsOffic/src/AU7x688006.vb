' Runs one HTML-hosted assessment unit through its lifecycle phases by overriding
' AssignedUnitModel. PreInit first runs the component's initAU, then builds a URL from
' Paths.BaseAnimatedAusUri and two resource strings, checks that the file exists and calls
' InitHtmlContainer with the resource title. Init loads that same URL into
' ApplicationManager.HtmlContainer, Test reads a "Bravo" variable from the container to score the
' unit, and TestComplete closes the container. Each phase opens a trace with DebutTrace and
' follows one error pattern: a WindowsApplicationException passes through unchanged, while any
' other exception is wrapped with that phase's error number and logged.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions

Friend Class AU7x688006
    Inherits AssignedUnitModel

#Region "Declarations - 'enuExceptionNumber'"
    ''' <summary>
    ''' The error numbers form a consecutive block with one number per lifecycle phase. A number is
    ''' set as ErrorNumber only when a foreign exception is wrapped, so a logged number shows which
    ''' phase failed.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU7x688006_PreInit_Error = 42506839
        AU7x688006_Init_Error = 42506840
        AU7x688006_InitComplete_Error = 42506841
        AU7x688006_PreTest_Error = 42506842
        AU7x688006_Test_Error = 42506843
        AU7x688006_TestComplete_Error = 42506844
    End Enum
#End Region

#Region "Declarations - Private variables"
    Private userParameters As New Tools.UserParameters
#End Region

#Region "Properties - Public"
    ''' <summary>
    ''' The unit always reports the Html type, whatever its state.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property
#End Region

#Region "Properties - 'Guid'"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
#End Region

#Region "Properties - Protected"
    ''' <summary>
    ''' Shadows the base Paths with the component's own Paths type. The getter casts the base value,
    ''' so it throws if the base holds any other type. The setter writes to the base, so both views
    ''' share one object.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(MyBase.Paths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property
#End Region

#Region "Methods - Public"
    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Réalise la phase de pré-initilaisation de la classe.
    ''' </summary>
    ''' <returns>Un objet de type 'ReadyState'.</returns>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim stringTools As New Tools.Common
        Dim initState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim externeSwfUrl As String
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Initialisation du composant.
            initState = My.Component.PreInit.initAU(Resources)
            If initState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return initState
            End If
            'Vérification si le fichier html est bien disponible.
            externeSwfUrl = stringTools.CombineUrl(Paths.BaseAnimatedAusUri,  _
                                                   My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), _
                                                   My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName"))
            ' The URL is BaseAnimatedAusUri + Var_AnimComp_Reference + HtmlContainer_FileName.
            ' Init passes the same three parts to SetContentPath, so a change to one resource key
            ' or path part must be made in both places.
            initState = My.Component.PreInit.IsHtmlFileExist(externeSwfUrl)
            ' A missing HTML file ends PreInit with the check's state. In that case the container
            ' is not initialised and the base PreInit is skipped.
            If initState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return initState
            End If
            ' Initialisation du container
            My.Component.ApplicationManager.InitHtmlContainer(My.Component.Resources.AuResources.Title)
        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown with a bare
            ' Throw, which keeps its own error number and stack trace.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit error number and written to Trace
            ' before it is thrown, so callers only ever see WindowsApplicationException.
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuexceptionnumber.AU7x688006_PreInit_Error
            Trace.TraceError("Error : " & exp.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exp
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit decides the final state only after the component init and the file
        ' check have both returned Ok.
        Return MyBase.PreInit()
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Réalise la phase d'initilaisation de la classe.
    ''' </summary>
    ''' <returns>Un objet de type 'ReadyState'.</returns>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim stringtools As New Tools.Common
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Loads the file that PreInit checked into the container, rebuilding the URL from the
            ' same resources rather than reusing PreInit's local value.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(stringtools.CombineUrl(Paths.BaseAnimatedAusUri, My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")))
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuexceptionnumber.AU7x688006_Init_Error
            Trace.TraceError("Error : " & exp.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exp
        Finally
            ' The Finally block runs on success and on both catch paths, before the end trace or
            ' the rethrow completes.
            stringtools = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Réalise la phase d'initilaisation de la classe.
    ''' </summary>
    ''' <returns>Un objet de type 'ReadyState'.</returns>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuexceptionnumber.AU7x688006_InitComplete_Error
            Trace.TraceError("Error : " & exp.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exp
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' On success, the state returned here is whatever the base InitComplete returns.
        Return MyBase.InitComplete()
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Réalise la phase de pré-test de la classe.
    ''' </summary>
    ''' <returns>Un objet de type 'ReadyState'.</returns>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuexceptionnumber.AU7x688006_PreTest_Error
            Trace.TraceError("Error : " & exp.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exp
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' On success, the outcome of this phase is the base PreTest result.
        Return MyBase.PreTest()
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Réaliser la phase du test de la classe
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Because result is ByRef, the caller always receives a fresh Result object, whatever
            ' it passed in.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result
            ' InvokeMember asks the "flash" element to run GetVariable("Bravo"), and CBool
            ' converts the answer. For example, a returned "true" gives True and a score of 100,
            ' while "false" gives 0. A value that CBool cannot convert throws and is reported
            ' under the Test error number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' The score is only ever 0 or 100, so this branch chooses between the two messages.
            ' Both messages are read with GetBaseStringValue, unlike the GetStringValue lookups
            ' used for paths.
            If result.Score = 0 Then
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuexceptionnumber.AU7x688006_Test_Error
            Trace.TraceError("Error : " & exp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exp
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test builds its own Ok state instead of calling the base Test. The end trace carries
        ' "Ok", and a caller reads the outcome from result.Score rather than from this state.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Réalise la phase du testcomplete de la classe.
    ''' </summary>
    ''' <returns>Un objet de type 'ReadyState'.</returns>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Closes the container that PreInit opened. Any failure here is wrapped under the
            ' TestComplete number, like the other phases.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuexceptionnumber.AU7x688006_TestComplete_Error
            Trace.TraceError("Error : " & exp.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exp
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Only after the container has closed does the base TestComplete supply the final state.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
