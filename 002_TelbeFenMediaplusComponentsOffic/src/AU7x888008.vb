''' <summary>
''' Takes one HTML-based assigned unit through the inherited AssignedUnitModel lifecycle. PreInit
''' validates the unit's resources and confirms that the HTML page exists before creating the HTML
''' container; Init loads the page; Test scores the unit from a value the page exposes; TestComplete
''' closes the container. The page URL is assembled the same way in PreInit and Init from
''' Paths.BaseAnimatedAusUri and two resource strings, so the check and the load refer to the same
''' file. The container is held by My.Component.ApplicationManager, so the later phases rely on
''' PreInit's InitHtmlContainer call having run first. In PreInit, Init, Test and TestComplete, a
''' WindowsApplicationException passes through as is, and any other exception is wrapped with a
''' phase number from enuexceptionnumber.
''' </summary>
Class AU7x888008
    Inherits AssignedUnitModel

#Region "Constantes"
#End Region

#Region "Variables"
    Private userParameters As New Tools.UserParameters
#End Region

    ''' <summary>
    ''' Error numbers set on the wrapping exception, one per phase, so a logged error identifies
    ''' which phase of this unit failed.
    ''' </summary>
    Private Enum enuexceptionnumber As Int32
        AU7x888008_PreInit_Error = 74542102
        AU7x888008_Init_Error = 74542103
        AU7x888008_InitComplete_Error = 74542104
        AU7x888008_PreTest_Error = 74542105
        AU7x888008_Test_Error = 74542106
        AU7x888008_TestComplete_Error = 74542107
    End Enum

#Region "Proprietés"
    ''' <summary>
    ''' Declares the unit as Html, which agrees with the HTML container created, loaded and closed
    ''' below.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.AssignedUnitModel.enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' The compile-time constant mySUBPRODUCT_OFFICE selects the GUID, so every Office build
    ''' identifies this unit differently and only the matching branch is compiled in.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
#If mySUBPRODUCT_OFFICE = "2k7" Then
            Return New System.Guid("F84C4C2E-CE78-46AC-975E-CFBC7448DB6B")
#ElseIf mySUBPRODUCT_OFFICE = "2010_Word" Then
            Return New System.Guid("1EE94EA8-05C4-403C-9B09-849256971FD3")
#ElseIf mySUBPRODUCT_OFFICE = "2010_Ppt" Then
            Return New System.Guid("A0473EC8-FB7D-417E-88C7-9D0D66249399")
#ElseIf mySUBPRODUCT_OFFICE = "2010_Access" Then
            Return New System.Guid("1F0BA09A-C991-4D53-88AE-9ADA6E92B85D")
#ElseIf mySUBPRODUCT_OFFICE = "2010_Excel" Then
            Return New System.Guid("A9F91DA3-CF12-461A-80F0-13930CD0F269")
#ElseIf mySUBPRODUCT_OFFICE = "2010_Outlook" Then
            Return New System.Guid("292D054C-CC0E-44B7-9A0C-3B2F139DE372")
#ElseIf mySUBPRODUCT_OFFICE = "2013_Word" Then
            Return New System.Guid("FC1299AC-D6E1-438E-9847-CF89F26E472C")
#ElseIf mySUBPRODUCT_OFFICE = "2013_Ppt" Then
            Return New System.Guid("96341BAF-6E0E-43D0-A9BC-3DAC5E3882F8")
#ElseIf mySUBPRODUCT_OFFICE = "2013_Access" Then
            Return New System.Guid("9147C163-8822-44C7-830B-9B6A53A26DD1")
#ElseIf mySUBPRODUCT_OFFICE = "2013_Excel" Then
            Return New System.Guid("22D0914D-C37E-4946-9A8B-179C27405B73")
#ElseIf mySUBPRODUCT_OFFICE = "2013_Outlook" Then
            Return New System.Guid("A130B5D2-A746-48FA-B1D8-DC403C220110")
#ElseIf mySUBPRODUCT_OFFICE = "2016_Word" Then
            Return New System.Guid("302FA117-4D4B-477C-8D9E-793CB036F802")
#ElseIf mySUBPRODUCT_OFFICE = "2016_Ppt" Then
            Return New System.Guid("4AD62665-1AB0-4637-BEB7-6B8A60A43C51")
#ElseIf mySUBPRODUCT_OFFICE = "2016_Access" Then
            Return New System.Guid("6D668B88-B9DC-4432-83CB-ADB7E616C92D")
#ElseIf mySUBPRODUCT_OFFICE = "2016_Excel" Then
            Return New System.Guid("D13C4DD3-8F89-4F83-8CED-30FFC7497CC7")
#ElseIf mySUBPRODUCT_OFFICE = "2016_Outlook" Then
            Return New System.Guid("0F8799E3-81E8-4899-B9E4-DD6AE02D9BB1")
#End If
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with a protected property that simply forwards get and set to
    ''' MyBase.Paths, so the same value is used here and in the base class.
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
    ''' Returns early with the failing state when resource setup or the file check is not Ok;
    ''' otherwise it creates the container and returns whatever MyBase.PreInit reports.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim mycomm As New Tools.Common
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim myReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Resource setup is checked first; a non-Ok state is handed straight back, so the file
            ' is not checked and no container is created.
            myReadyState = My.Component.PreInit.initAU(Resources)
            If (Not myReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return myReadyState
            End If

            ' Joins BaseAnimatedAusUri, Var_AnimComp_Reference and HtmlContainer_FileName into the
            ' page URL and checks that the file exists; Init builds the same URL, so the two must
            ' be kept in step.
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
            ' An exception that is already a WindowsApplicationException is rethrown with its own
            ' number after the exit trace.
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim LogEx As Common.Exceptions.WindowsApplicationException
            ' Other exceptions are wrapped as the inner exception of a WindowsApplicationException
            ' that names this class and carries the PreInit number, traced as an error and then
            ' thrown.
            LogEx = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            LogEx.ErrorNumber = CType(enuexceptionnumber.AU7x888008_PreInit_Error, Integer)
            System.Diagnostics.Trace.TraceError("Error : " & CType(LogEx, Common.Exceptions.BaseException).ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw LogEx
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when both checks passed and the container exists.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Loads the HTML page into the container that PreInit created, using the same URL that PreInit
    ''' checked, then returns the base Init state.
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
            LogEx.ErrorNumber = CType(enuexceptionnumber.AU7x888008_Init_Error, Integer)
            System.Diagnostics.Trace.TraceError("Error : " & CType(LogEx, Common.Exceptions.BaseException).ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw LogEx
        Finally
            ' Runs whether or not SetContentPath failed and only releases the local helper
            ' reference.
            mycomm = Nothing
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' Adds only trace calls around the base InitComplete and returns its state as is.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    ''' <summary>
    ''' Adds only trace calls around the base PreTest and returns its state as is.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Reads Bravo from the page's flash member and turns it into a score of 100 or 0 with a
    ''' matching message. When nothing throws it returns a fresh Ok state without consulting
    ''' MyBase.Test, so errors reach the caller only as exceptions.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' result is ByRef, so the caller's variable points at this new Result as soon as this
            ' line runs, even if the next line throws.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result()
            ' For example, a returned "true" gives a Score of 100 and "false" gives 0; a value
            ' CBool cannot convert throws, and the Catch below wraps that exception under the Test
            ' number.
            result.Score = CType(If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0), Integer) 'TRUE = 100, FALSE = 0
            ' A Score of 0 selects the Html_Response_A_AnimComp text and 100 selects
            ' Html_WellDone_AnimComp, both read with GetBaseStringValue.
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
            LogEx.ErrorNumber = CType(enuexceptionnumber.AU7x888008_Test_Error, Integer)
            System.Diagnostics.Trace.TraceError("Error : " & CType(LogEx, Common.Exceptions.BaseException).ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw LogEx
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
    ''' <summary>
    ''' Closes the HTML container opened in PreInit, which ends the cycle; any exception other than
    ''' WindowsApplicationException is wrapped with the TestComplete number.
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
            LogEx.ErrorNumber = CType(enuexceptionnumber.AU7x888008_TestComplete_Error, Integer)
            System.Diagnostics.Trace.TraceError("Error : " & CType(LogEx, Common.Exceptions.BaseException).ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw LogEx
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region
End Class
