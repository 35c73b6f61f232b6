Option Strict On
Option Explicit On

Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

''' <summary>AuDestinationMomentum : encapsulation de l'application originale
''' </summary>
Friend Class AU4x888018
    Inherits AssignedUnitModel

    '-----------------------------------------------------------------------------------------------------------------------------
    ' Définition des enumerations (sans la classe AssignedUnitModel)

#Region "Enumerations"

    ''' <summary>Définition des numéros d'exception de chaque méthode interne</summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' One number per phase, consecutive in the order the phases run. A logged error number
        ''' alone then identifies the failing phase of this class.
        ''' </summary>
        AU4x888018_preinit_error = 64510972
        AU4x888018_init_error = 64510973
        AU4x888018_initcomplete_error = 64510974
        AU4x888018_pretest_error = 64510975
        AU4x888018_test_error = 64510976
        AU4x888018_testcomplete_error = 64510977
    End Enum

#End Region

    '-----------------------------------------------------------------------------------------------------------------------------
    ' Surcharge de propriétés 

#Region "Propriétés surchargées"

    ''' <summary>Propriété Type (enumération AssignedUnitModel.enuAuType) surchargée pour détecter les erreurs de copier/coller d'AU</summary>
    ''' <value>Renvoie une propriété en lecture seule. A chaque AU de répondre, par défaut, AssignedUnitModel.enuAuType.None</value>
    ''' <returns>Une valeur de l'enumération AssignedUnitModel.enuAuType</returns>
    ''' <remarks>Propriété à implémenter sur chaque AU pour faciliter l'identification et la gestion de celle-ci par Media+</remarks>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            ' Html marks this unit as one hosted in the HTML container, replacing the base
            ' default of None.
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    ''' <summary>Propriété GUID surchargée pour détecter les erreurs de copier/coller d'AU</summary>
    ''' <value>System.Guid.Empty</value>
    ''' <returns>Rien du tout, savoir que System.Guid.Empty "{00000000-0000-0000-0000-000000000000}"</returns>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' Returning Nothing for a System.Guid yields Guid.Empty.
            Return Nothing
        End Get
    End Property

#End Region

#Region "Propriétés spécifiques de l'AU"

    ''' <summary>Surcharge de la propriété spécifique Paths pour fixer son type de classe</summary>
    ''' <value>Type de classe</value>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the base Paths only when the object is typed as this class. The
            ' CType throws InvalidCastException for any other stored type and returns Nothing
            ' for Nothing.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property


#End Region

#Region "Méthodes surchargées issues de l'interface IAssignedUnit de AssignedUnitModel"

    ''' <summary>Implémentation dans l'AU de la méthode PreInit : uniquement spécifique à l'AU elle même et à la liste de ses tasks</summary>
    ''' <returns>Un état avec une description</returns>
    Public Overrides Function PreInit() As ReadyState

        ' Instance d'utilité
        Dim loCommon As New Tools.Common

        ' Trace 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        ' The URL checked here must be composed exactly like the one Init loads. Otherwise the
        ' existence check covers a different file.
        Try
            ' on test si le ficher existe, on le fait dans l'AU meme car il peut y avoir des variables
            Dim oReadyState As ReadyState = My.Component.PreInit.IsHtmlFileExist(loCommon.CombineUrl(Paths.BaseAnimatedAusUri, _
                                                                                                     Resources.GetStringValue("Var_AnimComp_Reference"), _
                                                                                                     Resources.GetStringValue("HtmlContainer_FileName")), _
                                                                                                     Resources)

            ' The container is built only after the file is found. Init uses this container.
            If oReadyState.ReadyState = enuReadyState.Ok Then
                ' on l'initialise ici pour avoir une reference vers le DOM du fichier
                My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)
            Else
                ' Returning early passes the failed check's state to the caller and skips the
                ' base PreInit.
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If


        Catch wae As Common.Exceptions.WindowsApplicationException
            ' An exception of this type is rethrown untouched, keeping its error number and
            ' stack. Only the end trace is written first.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Messages d'exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x888018_preinit_error
            ' Any other exception is wrapped with this phase's number and logged before it is
            ' thrown.
            Diagnostics.Trace.TraceError("Error : " & newEx.ToString)

            ' Fin de Trace 
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw newEx

        Finally
            ' Libération memoire (ie pas de garbage collector persistant)
            loCommon = Nothing

        End Try

        ' Fin de Trace 
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only after a successful file check.
        Return MyBase.PreInit()

    End Function

    ''' <summary>Implémentation dans l'AU de la méthode Init : uniquement spécifique à l'AU elle même et à la liste de ses tasks</summary>
    ''' <returns>Un état avec une description</returns>
    Public Overrides Function Init() As ReadyState

        ' Instance d'utilité
        Dim loCommon As New Tools.Common

        ' Trace 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            ' Uses the container from PreInit and the same URL parts that PreInit verified.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath( _
                loCommon.CombineUrl(Paths.BaseAnimatedAusUri, _
                                    Resources.GetStringValue("Var_AnimComp_Reference"), _
                                    Resources.GetStringValue("HtmlContainer_FileName")))

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            ' Messages d'exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            ' A failure to load the page reports the init number rather than the preinit one.
            newEx.ErrorNumber = enuExceptionNumber.AU4x888018_init_error
            Diagnostics.Trace.TraceError("Error : " & newEx.ToString)

            ' Fin de Trace 
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw newEx

        Finally
            ' Libération memoire (ie pas de garbage collector persistant)
            loCommon = Nothing

        End Try

        ' Fin de Trace 
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>Implémentation dans l'AU de la méthode InitComplete : uniquement spécifique à l'AU elle même et à la liste de ses tasks</summary>
    ''' <returns>Un état avec une description</returns>
    Public Overrides Function InitComplete() As ReadyState

        ' Trace 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        ' This phase adds nothing beyond the base class. The handlers are kept so that tracing
        ' stays paired.
        Try

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            ' Messages d'exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x888018_initcomplete_error
            Diagnostics.Trace.TraceError("Error : " & newEx.ToString)

            ' Fin de Trace 
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw newEx
        End Try

        ' Fin de Trace 
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>Implémentation dans l'AU de la méthode PretTest : uniquement spécifique à l'AU elle même et à la liste de ses tasks</summary>
    ''' <returns>Un état avec une description</returns>
    Public Overrides Function PreTest() As ReadyState
        ' Trace 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        ' This phase adds nothing beyond the base class.
        Try

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            ' Messages d'exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x888018_pretest_error
            Diagnostics.Trace.TraceError("Error : " & newEx.ToString)

            ' Fin de Trace 
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw newEx
        End Try

        ' Fin de Trace 
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>Implémentation dans l'AU de la méthode Test : uniquement spécifique à l'AU elle même et à la liste de ses tasks</summary>
    ''' <returns>Un état avec une description</returns>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        ' Trace 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' A new Result always replaces whatever the caller passed in.
            result = New Result
            ' CBool turns the animation variable into a Boolean, and Nothing becomes False. A
            ' value it cannot convert raises an error logged under the test number. Example:
            ' True scores 100, False scores 0, and no third score exists.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")) = True, 100, 0)

            ' The message is chosen from the score: 0 gives Html_Response_A_AnimComp, 100
            ' gives Html_WellDone_AnimComp.
            If result.Score = 0 Then

                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")

            Else

                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")

            End If

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            ' Messages d'exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x888018_test_error
            Diagnostics.Trace.TraceError("Error : " & newEx.ToString)

            ' Fin de Trace 
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw newEx
        End Try

        ' Fin de Trace 
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        ' OK is returned for both scores, so the learner's result lives only in Score and
        ' Message. The base Test is not called here.
        Return New ReadyState(enuReadyState.Ok)

    End Function

    ''' <summary>Implémentation dans l'AU de la méthode TestComplete : uniquement spécifique à l'AU elle même et à la liste de ses tasks</summary>
    ''' <returns>Un état avec une description</returns>
    Public Overrides Function TestComplete() As ReadyState
        ' Trace 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        ' Must come after Test, since Test reads from the page closed here.
        Try
            ' nécessaire car le content est déclaré en static à l'HTML
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            ' Messages d'exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x888018_testcomplete_error
            Diagnostics.Trace.TraceError("Error : " & newEx.ToString)

            ' Fin de Trace 
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw newEx
        End Try

        ' Fin de Trace 
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function


#End Region

End Class
