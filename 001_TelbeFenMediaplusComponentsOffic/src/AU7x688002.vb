' Shows an HTML page in a container, then scores the user by reading a variable back from that
' page, all driven by the plug-in's lifecycle phases. PreInit initialises resources, checks that
' the HTML file exists and opens the container. Init points the container at that same file. Test
' reads "Bravo" from the "flash" element to give a score of 100 or 0 with a matching message, and
' TestComplete closes the container. Every phase traces its entry and exit, lets
' WindowsApplicationException pass unchanged, and wraps any other exception with a phase-specific
' error number.
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V2
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools

Friend Class AU7x688002
    Inherits AssignedUnitModel

#Region "Enumerations"

''' <summary>
''' Error numbers for the wrapped exceptions, one per lifecycle phase; only the first is explicit
''' and the rest count up by one, so Init_Error is 42506816 and TestComplete_Error is 42506820.
''' </summary>
Private Enum enuexceptionnumber
AU7x688002_PreInit_Error = 42506815
AU7x688002_Init_Error
AU7x688002_InitComplete_Error
AU7x688002_PreTest_Error
AU7x688002_Test_Error
AU7x688002_TestComplete_Error
End Enum


#End Region

#Region "Properties"

''' <summary>
''' Tells the base model that this unit is an HTML unit.
''' </summary>
Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
Get
Return AssignedUnitModel.enuAuType.Html
End Get
End Property

Public Overrides ReadOnly Property Guid() As Global.System.Guid
Get
Return New Global.System.Guid()
End Get
End Property

''' <summary>
''' Hides the base Paths with the component-specific type so that BaseAnimatedAusUri can be reached;
''' DirectCast throws if the base holds any other Paths type.
''' </summary>
Protected Shadows Property Paths() As Component.Paths
Get
Return DirectCast(MyBase.Paths, Component.Paths)
End Get
Set(ByVal value As Component.Paths)
MyBase.Paths = value
End Set
End Property

''' <summary>
''' Created with the instance and not read by any method here.
''' </summary>
Private userParameters As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.UserParameters

#End Region

#Region "Methods"

''' -----------------------------------------------------------------------------
''' <summary>
'''   S'execute avant l'initialisation des classes.
''' </summary>
''' -----------------------------------------------------------------------------
Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim commonHelper As New Tools.Common
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim Res As Client.Plugin.Base.AssignedUnit.ReadyState
            ' A non-Ok state from resource initialisation is returned as is, so the file check and
            ' container set-up are skipped.
            Res = My.Component.PreInit.initAU(Resources)
            If Res.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return Res
            End If

            ' Builds the page location from the animated-units base URI plus two resource strings;
            ' Init builds the same three-part path, so both must change together.
            Dim FileName As String = commonHelper.CombineUrl(Paths.BaseAnimatedAusUri, _
                                                      My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), _
                                                      My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName"))
            ' A missing page is reported as a non-Ok ready state rather than as an exception.
            Res = My.Component.PreInit.IsHtmlFileExist(FileName)
            If Res.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return Res
            End If

            ' Opens the HTML container titled from the unit's resources; Init and Test then work
            ' through ApplicationManager.HtmlContainer.
            My.Component.ApplicationManager.InitHtmlContainer(My.Component.Resources.AuResources.Title)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit number and logged before rethrowing,
            ' keeping the original as inner exception.
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - " & _
                "initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuexceptionnumber.AU7x688002_PreInit_Error
            Trace.TraceError("Error : " + ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex2
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit runs only after this unit's own steps succeed, and its state becomes
        ' the result.
        Return MyBase.PreInit()
End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   S'execute apres le preinit.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim commonHelper As New Tools.Common
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' The inner Try does the wrapping while the outer Finally clears the helper whether
            ' SetContentPath succeeds or throws.
            Try
                ' Loads the page checked in PreInit into the container.
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(commonHelper.CombineUrl(Paths.BaseAnimatedAusUri, _
                    My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), _
                    My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")))

            Catch ex As WindowsApplicationException
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase " & _
                    "d'initialisation de la classe : " & Me.GetType.ToString, ex)
                ex2.ErrorNumber = enuexceptionnumber.AU7x688002_Init_Error
                Trace.TraceError("Error : " + ex2.ToString)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw ex2
            End Try
        Finally
            commonHelper = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   S'execute apres le init.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
' Only the tracing and the base call do work in this phase.
Try
Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase " & _
                "d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuexceptionnumber.AU7x688002_InitComplete_Error
            Trace.TraceError("Error : " + ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex2
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' The base class decides the returned state.
        Return MyBase.InitComplete()
End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   S'execute avant le test.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
' Only the tracing and the base call do work in this phase.
Try
Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase " & _
                "de pré-test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuexceptionnumber.AU7x688002_PreTest_Error
            Trace.TraceError("Error : " + ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex2
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   S'execute pendant le test.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' A fresh Result replaces whatever the caller passed, because the parameter is ByRef.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result
            ' Reads the "Bravo" variable through the "flash" element and converts it with CBool,
            ' so a true value gives 100 and a false one gives 0; a value CBool cannot convert
            ' throws and is wrapped as Test_Error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' The message follows the score: 0 gets the response hint text and 100 gets the
            ' well-done text, both taken from the base resource strings.
            If result.Score = 0 Then
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase " & _
                 "du test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuexceptionnumber.AU7x688002_Test_Error
            Trace.TraceError("Error : " + ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex2
        End Try
        ' The closing trace carries "Ok", and Test returns its own Ok state instead of calling the
        ' base Test.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   S'execute apres le test.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Closes the container opened in PreInit once the result has been read.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase " & _
                "du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuexceptionnumber.AU7x688002_TestComplete_Error
            Trace.TraceError("Error : " + ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex2
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only after the container is closed.
        Return MyBase.TestComplete()
End Function

#End Region

End Class
