' Runs an Outlook 2013 assigned unit that shows an HTML animation page and scores whether the
' learner finished it. PreInit runs the shared unit initialisation, builds the page URL from the
' base animated-units URI and two resource strings, checks that the file exists and creates the
' HTML container. Init points that container at the same URL, Test reads a "Bravo" variable from
' the page's "flash" element, and TestComplete closes the container. Every phase traces its entry
' and exit, rethrows WindowsApplicationException unchanged and wraps any other exception with its
' own error number, so PreInit must succeed before the later phases touch the container.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp

Friend Class AU7x688005

    Inherits AssignedUnitModel

#Region "Members"

    ''' <summary>
    ''' Each phase stamps one of these numbers on the exception it wraps, so a logged error number
    ''' shows which phase failed.
    ''' </summary>
    Private Enum enuexceptionnumber As Integer
        AU7x688005_PreInit_Error = 42506833
        AU7x688005_Init_Error = 42506834
        AU7x688005_InitComplete_Error = 42506835
        AU7x688005_PreTest_Error = 42506836
        AU7x688005_Test_Error = 42506837
        AU7x688005_TestComplete_Error = 42506838
    End Enum

    Private userParameters As New Tools.UserParameters

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Reads and writes the base Paths value, so the URL built in PreInit and Init comes from
    ''' whatever the base class holds.
    ''' </summary>
    Protected Shadows Property Paths() As [Component].Paths
        Get
            Return MyBase.Paths
        End Get
        Set(ByVal value As [Component].Paths)
            MyBase.Paths = value
        End Set
    End Property

#Region "Initialise and Test procedures"

    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        Dim _outlineContent As String
        Dim objCommon As New Tools.Common
        Dim readyState As Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            ' A non-Ok state from the shared initialisation is handed back unchanged, and the
            ' remaining steps of this phase are skipped.
            readyState = My.Component.PreInit.initAU(Resources)
            If Not readyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            ' Init combines the same three parts to set the content path, so any change to how the
            ' URL is built must be made in both places.
            _outlineContent = objCommon.CombineUrl(Paths.BaseAnimatedAusUri _
                                                   , My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference") _
                                                   , My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName"))

            ' A missing page makes the phase return before the container exists, so the later
            ' phases have no container to use.
            readyState = My.Component.PreInit.IsHtmlFileExist(_outlineContent)
            If Not readyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreInit")
                Return readyState
            End If

            ' The container created here is the one Init configures, Test queries and TestComplete
            ' closes.
            My.Component.ApplicationManager.InitHtmlContainer(My.Component.Resources.AuResources.Title)

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuexceptionnumber.AU7x688005_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString())
            FinTrace(Me.GetType().ToString(), "PreInit")
            Throw newEx
        End Try

        FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base PreInit gives the final ready state only after every check in this unit has
        ' passed.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Dim objCommon As New Tools.Common
        DebutTrace(Me.GetType().ToString(), "Init")

        Try

            ' The inner Try wraps failures with the Init error number, while the outer Finally
            ' clears the helper on both success and failure.
            Try

                My.Component.ApplicationManager.HtmlContainer.SetContentPath(objCommon.CombineUrl( _
                Paths.BaseAnimatedAusUri, My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference") _
                , My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")))

            Catch ex As WindowsApplicationException
                FinTrace(Me.GetType().ToString(), "Init")
                Throw
            Catch ex As Exception
                Dim newEx As WindowsApplicationException
                newEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
                newEx.ErrorNumber = enuexceptionnumber.AU7x688005_Init_Error
                Trace.TraceError("Error : " & newEx.ToString())
                FinTrace(Me.GetType().ToString(), "Init")
                Throw newEx
            End Try

        Finally
            objCommon = Nothing
        End Try

        FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType().ToString(), "InitComplete")
        ' The empty Try means this phase only adds tracing and then defers to the base
        ' InitComplete.
        Try

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuexceptionnumber.AU7x688005_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())
            FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw newEx
        End Try

        FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType().ToString(), "PreTest")
        ' As in InitComplete, nothing runs here except tracing around the call to the base
        ' PreTest.
        Try

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuexceptionnumber.AU7x688005_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString())
            FinTrace(Me.GetType().ToString(), "PreTest")
            Throw newEx
        End Try

        FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType().ToString(), "Test")
        Try

            ' Because result is ByRef, this new instance replaces the caller's object before any
            ' scoring happens.
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            ' The page variable goes through CBool, so a value that converts to True gives a score
            ' of 100 and False gives 0. A value CBool can't convert throws, and that exception is
            ' wrapped with the Test error number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' The feedback message depends only on the score, so the two resource keys match the
            ' two possible scores, 0 and 100.
            If result.Score = 0 Then
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuexceptionnumber.AU7x688005_Test_Error
            Trace.TraceError("Error : " & newEx.ToString())
            FinTrace(Me.GetType().ToString(), "Test")
            Throw newEx
        End Try

        ' Test returns Ok whenever no exception occurs; pass or fail is carried only by
        ' result.Score, not by the ready state.
        FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' Closes the container opened in PreInit. Any failure is wrapped with the TestComplete
            ' number, and then the base TestComplete is skipped.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuexceptionnumber.AU7x688005_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())
            FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw newEx
        End Try

        FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region
End Class
