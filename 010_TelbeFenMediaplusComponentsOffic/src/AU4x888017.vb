Option Strict On
Option Explicit On

Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

''' <summary>AuDestinationMomentum : encapsulation de l'application originale
''' </summary>
Friend Class AU4x888017
    Inherits AssignedUnitModel

    '-----------------------------------------------------------------------------------------------------------------------------
    ' Définition des enumerations (sans la classe AssignedUnitModel)

#Region "Enumerations"

    ''' <summary>Définition des numéros d'exception de chaque méthode interne</summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' One number per phase, consecutive in the order the phases run. A logged error number
        ''' alone then tells which phase of this class failed.
        ''' </summary>
        AU4x888017_preinit_error = 64510762
        AU4x888017_init_error = 64510763
        AU4x888017_initcomplete_error = 64510764
        AU4x888017_pretest_error = 64510765
        AU4x888017_test_error = 64510766
        AU4x888017_testcomplete_error = 64510767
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
            ' Html tells the host that this unit runs in the HTML container. The base default
            ' is None.
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    ''' <summary>Propriété GUID surchargée pour détecter les erreurs de copier/coller d'AU</summary>
    ''' <value>System.Guid.Empty</value>
    ''' <returns>Rien du tout, savoir que System.Guid.Empty "{00000000-0000-0000-0000-000000000000}"</returns>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' In Visual Basic, Nothing converted to System.Guid gives Guid.Empty, the all-zero
            ' value.
            Return Nothing
        End Get
    End Property

#End Region

#Region "Propriétés spécifiques de l'AU"

    ''' <summary>Surcharge de la propriété spécifique Paths pour fixer son type de classe</summary>
    ''' <value>Type de classe</value>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' This uses Shadows, not Overrides, so code that holds the object as
            ' AssignedUnitModel reads the base Paths. The CType throws InvalidCastException if
            ' pioPaths holds another type, and it passes Nothing through unchanged.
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

        ' The URL checked here is built from the same three parts as the one Init loads.
        ' Change both together or the check no longer covers the page actually opened.
        Try
            ' on test si le ficher existe, on le fait dans l'AU meme car il peut y avoir des variables
            Dim oReadyState As ReadyState = My.Component.PreInit.IsHtmlFileExist(loCommon.CombineUrl(Paths.BaseAnimatedAusUri, _
                                                                                                     Resources.GetStringValue("Var_AnimComp_Reference"), _
                                                                                                     Resources.GetStringValue("HtmlContainer_FileName")), _
                                                                                                     Resources)

            ' The container is created only once the file is known to exist, and Init relies
            ' on this container.
            If oReadyState.ReadyState = enuReadyState.Ok Then
                ' on l'initialise ici pour avoir une reference vers le DOM du fichier
                My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)
            Else
                ' An early return hands the check's own state back to the caller and skips the
                ' base PreInit.
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If


        Catch wae As Common.Exceptions.WindowsApplicationException
            ' An exception already of this type keeps its own error number and stack. Only the
            ' trace is closed before it goes up, so every start trace has an end.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Messages d'exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x888017_preinit_error
            ' Any other exception is wrapped under this phase's number, and the wrapped form
            ' is logged before it is thrown.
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

        ' Reached only when the file check returned OK.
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
            ' Relies on the container that PreInit created, and on the same URL parts it
            ' checked.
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
            ' A failure to load the page is reported under the init number, not the preinit
            ' one.
            newEx.ErrorNumber = enuExceptionNumber.AU4x888017_init_error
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

        ' Only the base class work runs in this phase. The handlers keep the same shape as the
        ' other phases so traces stay balanced.
        Try

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            ' Messages d'exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x888017_initcomplete_error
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

        ' Only the base class work runs in this phase.
        Try

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            ' Messages d'exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x888017_pretest_error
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
            ' The caller's result is always replaced, so any object passed in is discarded.
            result = New Result
            ' The animation variable is converted with CBool. Nothing converts to False,
            ' giving 0, and a value that cannot convert raises an error reported under the
            ' test number. Example: True gives 100, False gives 0, and no other score occurs.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")) = True, 100, 0)

            ' The message follows the score: 0 picks the Html_Response_A_AnimComp text, 100
            ' picks Html_WellDone_AnimComp.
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
            newEx.ErrorNumber = enuExceptionNumber.AU4x888017_test_error
            Diagnostics.Trace.TraceError("Error : " & newEx.ToString)

            ' Fin de Trace 
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw newEx
        End Try

        ' Fin de Trace 
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        ' The phase reports OK whatever the score. A wrong answer shows only in Score and
        ' Message, and the base Test is not called.
        Return New ReadyState(enuReadyState.Ok)

    End Function

    ''' <summary>Implémentation dans l'AU de la méthode TestComplete : uniquement spécifique à l'AU elle même et à la liste de ses tasks</summary>
    ''' <returns>Un état avec une description</returns>
    Public Overrides Function TestComplete() As ReadyState
        ' Trace 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        ' Must stay after Test, which reads its answer from the page this closes.
        Try
            ' nécessaire car le content est déclaré en static à l'HTML
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            ' Messages d'exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x888017_testcomplete_error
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
