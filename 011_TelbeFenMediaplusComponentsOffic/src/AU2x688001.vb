' Runs one HTML-based assigned unit through the plugin lifecycle. PreInit checks that the unit's
' HTML page exists and sets up the HTML container, Init loads that page into the container, Test
' reads a "Bravo" variable from the page to score the answer, and TestComplete closes the
' container. PreInit and Init build the page URL the same way, from the animated-units base URI
' and two resource keys, so a change to one must be made to the other. Every phase handles errors
' alike: it rethrows a WindowsApplicationException unchanged and wraps any other exception with
' that phase's error number. It also closes its trace on every exit path.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Web
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Button
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component



Friend Class AU2x688001
    Inherits AssignedUnitModel




#Region "Constructor"

#End Region
#Region "AssignedUnit properties"

    ''' <summary>
    ''' Reports the unit as Html, which the test code relies on when it reads results through the
    ''' HTML container.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property
#End Region


#Region "Properties"
    ''' <summary>
    ''' Typed view over the inherited pioPaths field. CType fails at run time if the stored object
    ''' is not a Paths, so whatever fills pioPaths must store this type.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return CType(pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods of AU lifecycle"

    ''' <summary>
    ''' Only the first member has an explicit value; each later one is one higher. So Init_Error is
    ''' 22493129 and TestComplete_Error is 22493133, and inserting a member in the middle shifts
    ''' every number after it.
    ''' </summary>
    Private Enum enuexceptionnumber
        AU2x688001_PreInit_Error = 22493128
        AU2x688001_Init_Error
        AU2x688001_InitComplete_Error
        AU2x688001_PreTest_Error
        AU2x688001_Test_Error
        AU2x688001_TestComplete_Error

    End Enum

    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCommon As New TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Common()
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Contrôle de la présence de la page Html dédiée à l'animation
            Dim sHtmlPath As String = oCommon.CombineUrl(Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName"))
            ' Returns a ReadyState rather than throwing when the page is missing. The caller can
            ' then report the problem without an exception.
            Dim rdsHtmlExist As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(sHtmlPath, Me.Resources)
            ' Any state other than Ok returns early, before the container is created and before
            ' MyBase.PreInit runs. The trace is closed first so begin and end calls stay paired.
            If rdsHtmlExist.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rdsHtmlExist
            End If

            'Ajout de l'initialisation du container
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)
            
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Bare Throw keeps the original stack trace, and it stops an exception that is already
            ' typed from being wrapped a second time.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the original as its inner exception and logged.
            ' The error number set below lets callers tell which phase failed.
            Dim exa As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exa.ErrorNumber = enuexceptionnumber.AU2x688001_PreInit_Error
            Trace.TraceError("Error : " & exa.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exa
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when the page exists and the container was set up without error.
        Return MyBase.PreInit()
    End Function
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCommon As New TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Common()
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' The inner Try handles and wraps exceptions. The outer Try exists only so its Finally
            ' releases the helper on success and failure alike.
            Try
                'Ajout de l'url de la page
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(oCommon.CombineUrl(Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName")))



            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Throw

            Catch ex As Exception
                Dim exa As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                exa.ErrorNumber = enuexceptionnumber.AU2x688001_Init_Error
                Trace.TraceError("Error : " & exa.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Throw exa
            End Try
        Finally
            ' Runs after the inner Catch has rethrown, so the helper reference is dropped on every
            ' path out of Init.
            oCommon = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' Clears a shared flag on the component before the base InitComplete runs.
            My.Component.InitComplete.testSave = False


        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim exa As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exa.ErrorNumber = enuexceptionnumber.AU2x688001_InitComplete_Error
            Trace.TraceError("Error : " & exa.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exa
        End Try


        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Adds no behaviour of its own beyond tracing and the standard error wrapping around the base
    ''' PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw


        Catch ex As Exception

            Dim exa As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exa.ErrorNumber = enuexceptionnumber.AU2x688001_PreTest_Error
            Trace.TraceError("Error : " & exa.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exa
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            
            ' The caller's ByRef result is always replaced with a fresh instance. Any value passed
            ' in is discarded, and on failure the caller may hold this new, partly filled object.
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            
            'récupération de l'interface de communication JS-> VB
            ' Si variable bravo récupérée de façon aléatoire coche de la bonne réponse (appelé par jquery dans le html)
            'on attribue 100 de score ou 0
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            'Cas de l'échec
            If result.Score = 0 Then
                ' The message follows the score. A score of 0, meaning the page's Bravo variable
                ' converted to False, gives the response text; 100, meaning True, gives the
                ' well-done text. The score comes from CBool on the value returned by the page, so
                ' a value that cannot convert is caught below and wrapped as Test_Error.
                result.Message = Me.Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                'Cas de la réussite
                result.Message = Me.Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If
           


        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
            

        Catch ex As Exception
            Dim exa As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exa.ErrorNumber = enuexceptionnumber.AU2x688001_Test_Error
            Trace.TraceError("Error : " & exa.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exa

        End Try
        ' Unlike the other phases, Test returns its own Ok state and does not call MyBase. An
        ' answered test counts as Ok whether the score is 0 or 100.
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        'Appel fonction de fermeture du controle
        Try

            ' Closes the container that PreInit set up, so PreInit must have run before this
            ' phase.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim exa As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exa.ErrorNumber = enuexceptionnumber.AU2x688001_TestComplete_Error
            Trace.TraceError("Error : " & exa.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exa
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only after the container has closed without error.
        Return MyBase.TestComplete()
    End Function
#End Region


End Class
