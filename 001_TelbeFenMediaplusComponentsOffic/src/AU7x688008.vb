' Drives an HTML-based assigned unit through the plugin lifecycle by overriding each phase of
' AssignedUnitModel, preparing, showing, scoring and closing an animation in the shared HTML
' container of My.Component.ApplicationManager. PreInit checks the unit resources and that the
' animation file exists, then creates the container. Init loads that same file into it, Test reads
' a variable back from the loaded content to score the learner, and TestComplete closes the
' container. The phases must run in this order, because Init, Test and TestComplete all use the
' container that PreInit creates. Each phase uses the same trace and exception pattern.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component

Class AU7x688008
    Inherits AssignedUnitModel

#Region " Variables privées de la page "
    ''' <summary>
    ''' Récupération de l'objet qui permet d'instrumenter l'application par le biais de variables définies par la version automation de l'application
    ''' </summary>
    Private userParameters As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.UserParameters
#End Region

#Region " Types "
    ''' <summary>
    ''' Enumérations qui regroupe l'ensemble des numéros d'exception de la page
    ''' </summary>
    Private Enum enuexceptionnumber
        ''' <summary>
        ''' One error number per lifecycle phase, set on the wrapping WindowsApplicationException so
        ''' a logged failure shows which phase broke.
        ''' </summary>
        AU7x688008_PreInit_Error = 42506852
        AU7x688008_Init_Error = 42506853
        AU7x688008_InitComplete_Error = 42506854
        AU7x688008_PreTest_Error = 42506855
        AU7x688008_Test_Error = 42506856
        AU7x688008_TestComplete_Error = 42506857
    End Enum
#End Region

#Region " Proprietes "

    ''' <summary>
    ''' Always Html, matching the HTML container this unit drives in every phase.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows re-exposes the base Paths with the Component.Paths type, so BaseAnimatedAusUri can
    ''' be read directly in PreInit and Init; code holding an AssignedUnitModel reference still
    ''' reaches the base property.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Get
            Return MyBase.Paths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property



#End Region

#Region " Methodes ReadOnlys "

#End Region

#Region " Ecrans de dialogues "

#End Region

#Region " Evènements Plugin "

#End Region

#Region "Evenements"

#End Region

#Region " Evènements AssignedUnit "

    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objCommon As New Tools.Common()
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            ' Resource initialisation comes first; any state other than Ok is handed straight back
            ' to the caller, and the file check and container creation are skipped.
            Dim retourAnimComp As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If retourAnimComp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return retourAnimComp
            End If

            ' The path is BaseAnimatedAusUri joined with the Var_AnimComp_Reference and
            ' HtmlContainer_FileName resource values; Init builds the same path, so both must
            ' change together.
            Dim pathAnimComp As String = objCommon.CombineUrl(Paths.BaseAnimatedAusUri, New String() {My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")})
            'Test de la présence de l'animation 
            retourAnimComp = My.Component.PreInit.IsHtmlFileExist(pathAnimComp)
            ' A missing animation file stops PreInit with the state from IsHtmlFileExist, before
            ' any container is created.
            If retourAnimComp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return retourAnimComp
            End If


            '----------------------
            ' Initialisation du Container
            '---------------------- 
            My.Component.ApplicationManager.InitHtmlContainer(My.Component.Resources.AuResources.Title)


        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' WindowsApplicationException is rethrown unchanged so the error number it already
            ' carries is kept.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit error number, traced, and thrown in
            ' place of the original, which stays available as the inner exception.
            Dim genEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            genEx.ErrorNumber = enuexceptionnumber.AU7x688008_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & genEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw genEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Once every check has passed and the container exists, the base class decides the final
        ' ready state.
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objCommon As New Tools.Common()
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Try
            ' The inner Try translates exceptions, and the outer Try adds a Finally that releases
            ' objCommon on success and on failure.
            Try
                'chargement de l'animation 
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(objCommon.CombineUrl(Paths.BaseAnimatedAusUri, New String() {My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")}))


            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Throw
            Catch ex As Exception
                Dim genEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
                genEx.ErrorNumber = enuexceptionnumber.AU7x688008_Init_Error
                System.Diagnostics.Trace.TraceError("Error : " & genEx.ToString)
                TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Throw genEx
            End Try
        Finally
            ' Runs after the wrapped exception has been thrown as well as on the normal path.
            objCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        ' SetContentPath needs the container created in PreInit, so Init only works after a
        ' successful PreInit.
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        ' The Try block is empty, so this phase only traces and returns the base class result.
        Try

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim genEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            genEx.ErrorNumber = enuexceptionnumber.AU7x688008_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & genEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw genEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        ' Same as InitComplete: the base class alone decides the ready state for this phase.
        Try
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim genEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            genEx.ErrorNumber = enuexceptionnumber.AU7x688008_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & genEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw genEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' result is ByRef and is always replaced with a new Result, so any object the caller passed in
    ''' is discarded.
    ''' </summary>
    Public Overrides Function [Test](ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
            ' InvokeMember reads the Bravo variable from the loaded content, and CBool turns it
            ' into a pass or fail: a returned True or "True" gives 100, while Nothing or "False"
            ' gives 0. A value CBool cannot convert raises an exception, which is wrapped with the
            ' Test error number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' Only the two scores 100 and 0 are possible, so any score other than 0 gets the
            ' well-done message.
            If result.Score = 0 Then
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If


        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim genEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            genEx.ErrorNumber = enuexceptionnumber.AU7x688008_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & genEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw genEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        ' Returns Ok whatever the score; the pass or fail outcome travels only in result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        ' Closing the container ends the lifecycle, so TestComplete must run after Test has read
        ' its variable.
        Try
            'Libération de la demande d'animcomp
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim genEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            genEx.ErrorNumber = enuexceptionnumber.AU7x688008_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & genEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw genEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' After the container has closed, the base class supplies the final ready state.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
