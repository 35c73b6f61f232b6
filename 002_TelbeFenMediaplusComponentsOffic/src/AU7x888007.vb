''' <summary>
''' Runs one HTML-based assigned unit through the lifecycle it inherits from AssignedUnitModel.
''' PreInit checks the unit's resources and that its HTML page exists, then creates the HTML
''' container; Init loads the page into that container; Test reads a value from the page to score
''' it; TestComplete closes the container. PreInit and Init each rebuild the page URL from
''' Paths.BaseAnimatedAusUri and the same two resource strings, so the page Init loads is the one
''' PreInit checked. The container is reached through My.Component.ApplicationManager, so Init, Test
''' and TestComplete depend on PreInit's InitHtmlContainer call having run first. PreInit, Init,
''' Test and TestComplete pass a WindowsApplicationException through unchanged and wrap any other
''' exception with a phase-specific number from enuexceptionnumber.
''' </summary>
Class AU7x888007
    Inherits AssignedUnitModel

#Region "Constantes"
#End Region

#Region "Variables"
    Private userParameters As New Tools.UserParameters
#End Region

    ''' <summary>
    ''' Numbers set on the wrapping exception so a logged error names the phase that failed; the
    ''' Catch blocks of PreInit, Init, Test and TestComplete each use their own member.
    ''' </summary>
    Private Enum enuexceptionnumber As Int32
        AU7x888007_PreInit_Error = 74542096
        AU7x888007_Init_Error = 74542097
        AU7x888007_InitComplete_Error = 74542098
        AU7x888007_PreTest_Error = 74542099
        AU7x888007_Test_Error = 74542100
        AU7x888007_TestComplete_Error = 74542101
    End Enum

#Region "Proprietés"
    ''' <summary>
    ''' Reports the unit as Html, which matches the HTML container that the lifecycle methods
    ''' create, load and close.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.AssignedUnitModel.enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' The GUID is chosen at compile time by the mySUBPRODUCT_OFFICE constant, so each Office build
    ''' of this component gives the unit its own identifier and only the matching branch is compiled
    ''' in.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
#If mySUBPRODUCT_OFFICE = "2k7" Then
            Return New System.Guid("7FA9E009-0059-4BAF-9A10-B7E40DCA6329")
#ElseIf mySUBPRODUCT_OFFICE = "2010_Word" Then
            Return New System.Guid("2C9D65DE-D754-4BAD-8DEF-D015BA3083C1")
#ElseIf mySUBPRODUCT_OFFICE = "2010_Ppt" Then
            Return New System.Guid("C4CC39A5-B762-4088-8A73-5716BFB8AD2C")
#ElseIf mySUBPRODUCT_OFFICE = "2010_Access" Then
            Return New System.Guid("C0E7D0F8-B8C7-46E6-BF87-C730680980BE")
#ElseIf mySUBPRODUCT_OFFICE = "2010_Excel" Then
            Return New System.Guid("A6353F5A-D214-4C97-BD35-FD983F91B556")
#ElseIf mySUBPRODUCT_OFFICE = "2010_Outlook" Then
            Return New System.Guid("B5B55C10-5D21-4C5F-9E98-16EEBE90D128")
#ElseIf mySUBPRODUCT_OFFICE = "2013_Word" Then
            Return New System.Guid("23948C53-A036-45DB-A394-F9DA96F4A15A")
#ElseIf mySUBPRODUCT_OFFICE = "2013_Ppt" Then
            Return New System.Guid("5ECE1187-F5C5-42D8-9461-ACC873409616")
#ElseIf mySUBPRODUCT_OFFICE = "2013_Access" Then
            Return New System.Guid("44003D5C-6ADD-46B2-9AA8-C46597FD85E4")
#ElseIf mySUBPRODUCT_OFFICE = "2013_Excel" Then
            Return New System.Guid("EC64E5E3-9CDA-486F-9DB8-5114D68C80E4")
#ElseIf mySUBPRODUCT_OFFICE = "2013_Outlook" Then
            Return New System.Guid("359A8FD0-53A4-488A-AA73-9ADA9F7F52CC")
#ElseIf mySUBPRODUCT_OFFICE = "2016_Word" Then
            Return New System.Guid("E98B4151-75F3-429A-A480-B80EFEA7DCEC")
#ElseIf mySUBPRODUCT_OFFICE = "2016_Ppt" Then
            Return New System.Guid("D97C7158-B8DA-4B0F-9756-435FBF71C358")
#ElseIf mySUBPRODUCT_OFFICE = "2016_Access" Then
            Return New System.Guid("EC2DA939-5A3E-49CD-9ACC-C6858AF44447")
#ElseIf mySUBPRODUCT_OFFICE = "2016_Excel" Then
            Return New System.Guid("4073FC5B-DDA4-4B8B-AE89-A87F1BEB2BC7")
#ElseIf mySUBPRODUCT_OFFICE = "2016_Outlook" Then
            Return New System.Guid("88EB84D7-809F-4001-A17E-50A7649D2D43")
#End If
        End Get
    End Property

    ''' <summary>
    ''' Hides the base Paths with a protected property that reads and writes straight through to
    ''' MyBase.Paths, so the URL built from Paths here uses the value the base class holds.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return MyBase.Paths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region "Acces"
#End Region

#Region "Methodes Publiques"
#End Region

#Region "Methodes Privées"
#End Region

#Region "Methodes Protegées"
    ''' <summary>
    ''' Returns the first non-Ok state from resource setup or the file check without creating the
    ''' container; when both are Ok it creates the container and lets MyBase.PreInit decide the
    ''' final state.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim mycomm As New Tools.Common
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim myReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Resource setup comes first; if it reports anything other than Ok, that state goes
            ' straight back to the caller and the file check and container creation are skipped.
            myReadyState = My.Component.PreInit.initAU(Resources)
            If (Not myReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return myReadyState
            End If

            ' The page URL joins BaseAnimatedAusUri, the Var_AnimComp_Reference value and the
            ' HtmlContainer_FileName value, and the file must exist before any container is made;
            ' Init joins the same three parts, so a change here must be repeated there.
            myReadyState = My.Component.PreInit.IsHtmlFileExist(mycomm.CombineUrl(Paths.BaseAnimatedAusUri, My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")))
            If (Not myReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If

            '------------------------------------------
            '  ajout du container html
            '------------------------------------------
            My.Component.ApplicationManager.InitHtmlContainer(My.Component.Resources.AuResources.Title)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException keeps its own message and error number; only the exit
            ' trace is written before it is rethrown.
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim LogEx As Common.Exceptions.WindowsApplicationException
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' that names this class and carries the PreInit number; that exception is written to
            ' the diagnostic trace and thrown in place of the original.
            LogEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            LogEx.ErrorNumber = CType(enuexceptionnumber.AU7x888007_PreInit_Error, Integer)
            System.Diagnostics.Trace.TraceError("Error : " & CType(LogEx, Common.Exceptions.BaseException).ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw LogEx
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when both checks were Ok and the container was created.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Points the container created in PreInit at the HTML page, using a URL assembled exactly as
    ''' in PreInit's existence check, then returns the base Init state.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim mycomm As New Tools.Common
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(mycomm.CombineUrl(Paths.BaseAnimatedAusUri, My.Component.Resources.AuResources.GetStringValue("Var_AnimComp_Reference"), My.Component.Resources.AuResources.GetStringValue("HtmlContainer_FileName")))
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim LogEx As Common.Exceptions.WindowsApplicationException
            LogEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            LogEx.ErrorNumber = CType(enuexceptionnumber.AU7x888007_Init_Error, Integer)
            System.Diagnostics.Trace.TraceError("Error : " & CType(LogEx, Common.Exceptions.BaseException).ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw LogEx
        Finally
            ' Runs on both success and failure and only drops the local reference to the helper.
            mycomm = Nothing
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' Adds entry and exit trace calls around the base InitComplete and returns its state
    ''' unchanged.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    ''' <summary>
    ''' Adds entry and exit trace calls around the base PreTest and returns its state unchanged.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Scores the unit from the page: it reads the Bravo variable through the container's flash
    ''' member and sets the score and message from it. On the normal path it returns a new Ok state
    ''' instead of calling MyBase.Test, so failures reach the caller as exceptions rather than as a
    ''' ReadyState.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Because result is ByRef, the caller's variable holds this new Result from here on,
            ' even if a later line throws.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result()
            ' CBool converts whatever GetVariable returns. For example, a returned "true" gives
            ' True and a Score of 100, and "false" gives 0; a value CBool cannot convert throws,
            ' and the Catch below wraps that exception with the Test number.
            result.Score = CType(If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0), Integer) 'TRUE = 100, FALSE = 0
            ' The message follows the score: 0 selects Html_Response_A_AnimComp and 100 selects
            ' Html_WellDone_AnimComp, both read with GetBaseStringValue rather than
            ' GetStringValue.
            If (result.Score = 0) Then
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = My.Component.Resources.AuResources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim LogEx As Common.Exceptions.WindowsApplicationException
            LogEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            LogEx.ErrorNumber = CType(enuexceptionnumber.AU7x888007_Test_Error, Integer)
            System.Diagnostics.Trace.TraceError("Error : " & CType(LogEx, Common.Exceptions.BaseException).ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw LogEx
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
    ''' <summary>
    ''' Closes the HTML container that PreInit opened, which ends the unit's cycle; any exception
    ''' other than WindowsApplicationException is wrapped with the TestComplete number like the
    ''' other phases.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim LogEx As Common.Exceptions.WindowsApplicationException
            LogEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            LogEx.ErrorNumber = CType(enuexceptionnumber.AU7x888007_TestComplete_Error, Integer)
            System.Diagnostics.Trace.TraceError("Error : " & CType(LogEx, Common.Exceptions.BaseException).ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw LogEx
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region
End Class
