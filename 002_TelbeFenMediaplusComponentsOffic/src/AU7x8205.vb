' Runs one assigned unit against Outlook through the lifecycle overrides PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. Each phase hands most of its work to the matching
' My.Component helper and returns at once with any ReadyState that is not OK. PreInit saves user
' parameters into savedUserParameters and stores the account type and connection mode on the
' nested ResourceManager. Test reads those values back and scores 0 or 100, depending on whether a
' named dialog is found and any of three option buttons in it is checked, and TestComplete
' restores the saved parameters. Every phase rethrows WindowsApplicationException unchanged and
' wraps any other exception with its own number from enuExceptionNumber.
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Friend Class AU7x8205
    Inherits AssignedUnitModel
    ''' <summary>
    ''' PreInit fills this (SaveRegistryValues, then SaveParamUser) and TestComplete reads it back,
    ''' so the same unit instance must be used from PreInit through TestComplete for the restore to
    ''' see the saved values.
    ''' </summary>
    Private savedUserParameters As New UserParameters
    Private jalralorManager As New JalralorFolderManager
    ''' <summary>
    ''' Supplies the account type and connection mode stored on the ResourceManager, and the
    ''' explorer and folder display calls used in PreInit and Init.
    ''' </summary>
    Private commonTools As New Tools.Common
    ''' <summary>
    ''' Window helper that Test and isCheckedButtonOutOfOffice use to find the dialog and its
    ''' controls by name.
    ''' </summary>
    Private dialogBoxTool As New DialogBox
    Private accountType As Tools.Common.enuAccountType


    ' #########################################################
#Region "AssignedUnitModel Implementation"
    ' #########################################################
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Overloads hides the base Paths with the Outlook-specific type; the getter's DirectCast
    ''' throws InvalidCastException if the base holds any other Paths type, and the setter writes
    ''' straight through to the base storage.
    ''' </summary>
    Protected Overloads Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths
        Get
            Return DirectCast(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
            MyBase.Paths = Value
        End Set
    End Property


    ' ##################################################################################

    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try


            ' Initialize path & filename
            Dim eReadyState As AssignedUnit.ReadyState

            ' First gate: initAU sets up paths and file names from Resources, and a non-OK state
            ' ends PreInit before anything has been saved into savedUserParameters.
            eReadyState = My.Component.PreInit.initAU(Resources)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return eReadyState
            End If

            '############################
            'Check if the application is valid
            eReadyState = My.Component.PreInit.IsValidApplication
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return eReadyState
            End If

            '############################
            'Check if no dialog box is present
            eReadyState = My.Component.PreInit.IsDialogBoxClosed()
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return eReadyState
            End If


            ' back up registry values
            My.Component.PreInit.SaveRegistryValues(savedUserParameters)
            ' Registry values were saved just before this call, so a non-OK return from here on
            ' leaves savedUserParameters only partly filled (ParamUser not yet saved) when
            ' TestComplete later restores from it.
            eReadyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Me.Paths)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return eReadyState
            End If

            'Check if the account configured corresponds to the account configured by default. We can only work with the default account
            eReadyState = My.Component.PreInit.isCorrectAccount()
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return eReadyState
            End If

            ' Test and HtmlQuery read these two values, so they must be set here before the query
            ' text or the grade is produced; if this is skipped, both keep their defaults,
            ' Exchange and OffLine, which count as not connected.
            DirectCast(pioResources, ResourceManager).DefaultStoreType = commonTools.getCurrentAccountType
            DirectCast(pioResources, ResourceManager).ConnectionType = commonTools.getAccountConnectionMode

            ' back up konten / datendateien nutzen
            My.Component.PreInit.SaveParamUser(savedUserParameters)
            ' Opens a maximized explorer on the Inbox after the user parameters are saved, so
            ' Init's displayFolder finds an active explorer.
            commonTools.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            eReadyState = My.Component.PreInit.FinalTasks
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                ' mehrere Konten / Datendateien (mehrfachselektion) was not set to "nein" . Stop As.
                Return eReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any exception other than WindowsApplicationException is wrapped with the PreInit
            ' number and logged through Trace.TraceError before being thrown; the catch above lets
            ' WindowsApplicationException through so its own ErrorNumber is kept.
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x8205_PreInit_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw jalralorEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every check returned OK; the base PreInit then supplies the final
        ' state.
        Return MyBase.PreInit

        ' ###############################
    End Function


    ''' <summary>
    ''' Follows the same pattern: the base Init is called only when CommonTasks returns OK and no
    ''' exception occurs.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Dim eReadyState As AssignedUnit.ReadyState

            eReadyState = My.Component.Init.CommonTasks()
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return eReadyState
            End If

            Dim infos As New FolderInfos
            infos.SourceFolder = Paths.SourceFilePath
            infos.DestinationFolder = Paths.Workingfolder
            ' Shows the folder currently selected in Outlook's active explorer; this needs the
            ' explorer that PreInit opened, and a missing explorer ends in the generic catch and
            ' is wrapped with the Init error number.
            commonTools.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x8205_Init_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw jalralorEx
        Finally
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''---------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim eReadyState As AssignedUnit.ReadyState

            ' Both helpers are gates; a non-OK state from either is returned as is, and the base
            ' InitComplete is not called.
            eReadyState = My.Component.InitComplete.CommonTasks()
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return eReadyState
            End If

            eReadyState = My.Component.InitComplete.FinalTasks(True)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return eReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x8205_InitComplete_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw jalralorEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim eReadyState As AssignedUnit.ReadyState

            eReadyState = My.Component.PreTest.CommonTasks()
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return eReadyState
            End If


            ' The explorer check comes before Activate(False), so without an Outlook explorer
            ' PreTest stops without activating the application.
            eReadyState = My.Component.PreTest.hasExplorer
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return eReadyState
            End If

            My.Component.ApplicationManager.Activate(False)

            ' Only the store type is refreshed here; ConnectionType keeps the value recorded in
            ' PreInit.
            DirectCast(pioResources, ResourceManager).DefaultStoreType = commonTools.getCurrentAccountType

            eReadyState = My.Component.PreTest.FinalTasks()
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x8205_PreTest_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw jalralorEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is ByRef and is replaced before anything else, so the caller holds a fresh Result
        ' even if an exception is thrown later.
        result = New AssignedUnit.Result

        Try

            ' Parses as ((DefaultStoreType = Exchange) = False) Or (ConnectionType = OffLine): an
            ' Exchange account that is not OffLine goes on, while any other store type, or
            ' Exchange while OffLine, scores 0 with the not-Exchange message.
            If DirectCast(pioResources, ResourceManager).DefaultStoreType = Tools.Common.enuAccountType.Exchange = False Or DirectCast(pioResources, ResourceManager).ConnectionType = Tools.Common.enuConnectionType.OffLine Then
                result.Score = 0
                result.Message = DirectCast(pioResources, TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_SRF_NotExchangeConnected")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Only the first ';'-separated name is used to find the dialog; for a value such as
            ' "A;B" only "A" is searched, and a value without ';' gives a one-element array, so
            ' index 0 exists.
            Dim sDialogBoxNames() As String = DirectCast(pioResources, TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("var_dialogboxnames").Split(";"c)
            Dim DialogHandle As IntPtr = dialogBoxTool.getHwndWindow(sDialogBoxNames(0), True, 0, False, "")
            ' A zero handle means the dialog window was not found, which is graded 0 with the
            ' Html_Response_SRF message rather than treated as an error.
            If DialogHandle.ToInt32() = 0 Then
                result.Score = 0
                result.Message = DirectCast(pioResources, TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' And does not short-circuit, so all three option lookups run; the score is 0 only
            ' when none of var_optionname, var_optionname1 and var_optionname2 is a checked
            ' button, and one checked option is enough to reach the score of 100.
            If isCheckedButtonOutOfOffice(DialogHandle, DirectCast(pioResources, TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("var_optionname")) = False And isCheckedButtonOutOfOffice(DialogHandle, DirectCast(pioResources, TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("var_optionname1")) = False And isCheckedButtonOutOfOffice(DialogHandle, DirectCast(pioResources, TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("var_optionname2")) = False Then
                result.Score = 0
                result.Message = DirectCast(pioResources, TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            result.Score = 100
            result.Message = pioResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x8205_Test_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw jalralorEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        ' Every path without an exception returns OK; the grade travels in result, not in the
        ' ReadyState.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim eReadyState As AssignedUnit.ReadyState

            ' When CommonTasks fails, registry values are restored unless the state asks to show a
            ' dialog and wait for manual action; on this path ParamUser is never restored and
            ' FinalTasks does not run.
            eReadyState = My.Component.TestComplete.CommonTasks()
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(savedUserParameters)
                End If
                Return eReadyState
            End If

            ' Restore ParamUser
            My.Component.TestComplete.RestoreParamUser(savedUserParameters)
            ' Restore UserParameters
            My.Component.TestComplete.RestoreRegistryValues(savedUserParameters)

            ' FinalTasks runs only after both restores, and receives the Outlook-typed Paths.
            eReadyState = My.Component.TestComplete.FinalTasks(Me.Paths)
            If eReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return eReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU7x8205_TestComplete_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw jalralorEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

#End Region

    ''' <summary>
    ''' Finds a named child control, passing parentHandle as the parent argument, and sends
    ''' BM_GETCHECK (&amp;HF0), returning True only for BST_CHECKED (1). An unchecked (0) or
    ''' indeterminate (2) button, a control that is not found, or a control of another class all
    ''' give False.
    ''' </summary>
    Public Function isCheckedButtonOutOfOffice(parentHandle As System.IntPtr, sNameOption As String) As Boolean

        TraceHelp.DebutTrace("DialogBox", "isCheckedButtonOutOfOffice")

        Try

            Dim hwnd As New System.IntPtr()
            hwnd = dialogBoxTool.getHwndWindow(sNameOption, False, parentHandle.ToInt32(), True, "")
            If (hwnd = System.IntPtr.Zero) Then
                Return False
            End If
            ' The class name is lower-cased before comparing, so "Button" and "BUTTON" both match.
            If (dialogBoxTool.getWindowClassName(hwnd).ToLower = "button") Then
                If (dialogBoxTool.sendHwndMessage(hwnd, &HF0, New System.IntPtr(0), New System.IntPtr(0)) = 1) Then
                    Return True
                End If
            End If
            Return False

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("DialogBox", "isCheckedButtonOutOfOffice")
            Throw
        Catch ex As Exception
            ' Unlike the phase handlers, this wrapper sets no ErrorNumber.
            Dim jalralorEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction DialogBox.isCheckedButtonOutOfOffice pour savoir si l'option du gestionnaire d'absence est activée.", ex)
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace("DialogBox", "isCheckedButtonOutOfOffice")
            Throw jalralorEx
        End Try

    End Function

    Public Overrides Sub SetResource(resourceAssembly As System.Reflection.Assembly)
        ' Installs the nested ResourceManager keyed by the short type name; every
        ' DirectCast(pioResources, ResourceManager) in this class fails unless this override has
        ' run first.
        Me.pioResources = New ResourceManager(Me.GetType.Name, resourceAssembly)
    End Sub

    ''' <summary>
    ''' Holds the account state from PreInit next to the string resources, so that Test and
    ''' HtmlQuery can branch on it.
    ''' </summary>
    Public Class ResourceManager
        Inherits TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager
        ''' <summary>
        ''' With these defaults (Exchange, OffLine) and no update from PreInit, HtmlQuery returns
        ''' Html_Query_NotExchangeConnected and Test scores 0.
        ''' </summary>
        Private accountType As Tools.Common.enuAccountType = Tools.Common.enuAccountType.Exchange
        Private eConnectionType As Tools.Common.enuConnectionType = Tools.Common.enuConnectionType.OffLine

        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

        Public Overrides ReadOnly Property HtmlQuery() As String
            Get
                ' Uses the same condition as Test, so the query shown and the grading agree:
                ' Exchange with any connection type other than OffLine gets Html_Query, and
                ' anything else gets the not-connected query.
                If Me.DefaultStoreType = Tools.Common.enuAccountType.Exchange = False Or Me.ConnectionType = Tools.Common.enuConnectionType.OffLine Then
                    Return Me.GetStringValue("Html_Query_NotExchangeConnected")

                Else
                    Return Me.GetStringValue("Html_Query")
                End If

            End Get
        End Property

        Public Property DefaultStoreType() As Tools.Common.enuAccountType
            Get
                Return Me.accountType
            End Get
            Set(ByVal Value As Tools.Common.enuAccountType)
                Me.accountType = Value
            End Set
        End Property

        Public Property ConnectionType() As Tools.Common.enuConnectionType
            Get
                Return Me.eConnectionType
            End Get
            Set(ByVal Value As Tools.Common.enuConnectionType)
                Me.eConnectionType = Value
            End Set
        End Property

    End Class

    ' #########################################################
#Region "Gestion des erreurs"
    ' #########################################################
    Friend Enum enuExceptionNumber As Integer
        ' Pre Init
        AU7x8205_PreInit_Error = 74541827
        ' Init
        AU7x8205_Init_Error = 74541828
        ' InitComplete
        AU7x8205_InitComplete_Error = 74541829
        ' PreTest
        AU7x8205_PreTest_Error = 74541830
        ' Test
        AU7x8205_Test_Error = 74541831
        ' TestComplete
        AU7x8205_TestComplete_Error = 74541832
    End Enum

#End Region
    ' #########################################################
End Class
