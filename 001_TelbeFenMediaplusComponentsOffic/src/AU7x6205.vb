' Checks, inside Outlook, whether an out-of-office option is switched on in an open dialog, and
' scores the result 0 or 100. The host calls the lifecycle overrides in turn: PreInit, Init,
' InitComplete, PreTest, Test, TestComplete. State is passed between phases in two places.
' userParams is saved in PreInit and restored in TestComplete. The nested ResourceManager holds
' the account type and connection mode that PreInit and PreTest write and that Test and HtmlQuery
' read. Each phase wraps unexpected errors in a WindowsApplicationException carrying its own
' number from enuExceptionNumber.
Option Strict On 
Option Explicit On 

Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component


Class AU7x6205
    Inherits AssignedUnitModel

    ''' <summary>
    ''' The same instance is filled by SaveRegistryValues and SaveParamUser in PreInit and read back
    ''' by the restore calls in TestComplete, so it must live for the whole lifecycle.
    ''' </summary>
    Private userParams As New UserParameters
    Private jalralorManager As New JalralorFolderManager
    Private commonTool As New Tools.Common
    ''' <summary>
    ''' Shared by Test and isCheckedButtonOutOfOffice to find windows by name and to query them.
    ''' </summary>
    Private dialogBoxTool As New DialogBox
    Private accountType As Tools.Common.enuAccountType
    ''' <summary>
    ''' Each phase's catch block sets one of these values as ErrorNumber, so a logged error shows
    ''' which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x6205_PreInit_Error = 42506614
        AU7x6205_Init_Error = 42506615
        AU7x6205_InitComplete_Error = 42506616
        AU7x6205_PreTest_Error = 42506617
        AU7x6205_Test_Error = 42506618
        AU7x6205_TestComplete_Error = 42506619
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Re-types the base Paths as Component.Paths. The getter's CType throws if the base holds
    ''' another type. The setter writes through to the base, so both views share one value.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(MyBase.Paths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#Region "Public methods"

    ''' <summary>
    ''' Runs a chain of checks, and each returns early with its non-Ok state, so later steps and
    ''' MyBase.PreInit are skipped. The registry and user-parameter values saved here are the ones
    ''' TestComplete restores.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim readyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            readyState = My.Component.PreInit.IsValidApplication()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            readyState = My.Component.PreInit.IsDialogBoxClosed()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            'enregistre valeurs registry
            My.Component.PreInit.SaveRegistryValues(userParams)

            'tache commune
            readyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If
            readyState = My.Component.PreInit.isCorrectAccount()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If
            ' Stores the account type and connection mode on the resource manager for Test and
            ' HtmlQuery. The CType needs pioResources to be the nested ResourceManager created by
            ' SetResource; otherwise the cast fails and is reported as a PreInit error.
            CType(pioResources, ResourceManager).DefaultStoreType = commonTool.getCurrentAccountType
            CType(pioResources, ResourceManager).ConnectionType = commonTool.getAccountConnectionMode
            'enregistre les parametres utilisateurs
            My.Component.PreInit.SaveParamUser(userParams)

            ' Brings up the Inbox in a maximized explorer before the final tasks run.
            commonTool.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)
            'tache finales 
            readyState = My.Component.PreInit.FinalTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU7x6205_PreInit_Error)
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Only reached when every step returned Ok; the base class then decides the final state.
        Return MyBase.PreInit()

    End Function
    ''' <summary>
    ''' Runs the common tasks, fills a FolderInfos from Paths (source file path to working folder),
    ''' and shows the active explorer's current folder. The state returned by FinalTasks is not
    ''' checked; the result comes from MyBase.Init.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim fldInfo As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfo As Client.Plugin.Base.Component.FileInfos
        Dim folderInfo As Client.Plugin.Base.Component.FolderInfos
        Dim assemblyFolder As Client.Plugin.Base.Component.FolderInfos

        Try

            Dim readyState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return readyState
            End If
            folderInfo = New Client.Plugin.Base.Component.FolderInfos
            folderInfo.SourceFolder = Me.Paths.SourceFilePath
            folderInfo.DestinationFolder = Me.Paths.Workingfolder
            ' If Outlook has no explorer window, ActiveExplorer is Nothing. The resulting
            ' exception is then reported as an Init error.
            commonTool.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU7x6205_Init_Error)
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exp
        Finally
            ' Runs on every exit path, including the early return and both rethrows.
            folderInfo = Nothing
            fileInfo = Nothing
            assemblyFolder = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' Two steps. A non-Ok state from either is returned at once; otherwise the base class result
    ''' is returned.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim cbPOP As Microsoft.Office.Core.CommandBarPopup = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            Dim readyState As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If

            'tache finales 
            readyState = My.Component.InitComplete.FinalTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU7x6205_InitComplete_Error)
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    ''' <summary>
    ''' After the common tasks and the explorer check, Outlook is activated and DefaultStoreType is
    ''' read again. ConnectionType is not refreshed here, so it keeps the value set in PreInit.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim fldInfo As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'tache commune
            Dim readyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If
            'teste si outlook est toujours ouvert
            readyState = My.Component.PreTest.hasExplorer()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If
            My.Component.ApplicationManager.Activate(False)
            CType(pioResources, ResourceManager).DefaultStoreType = commonTool.getCurrentAccountType
            'tache finales 
            readyState = My.Component.PreTest.FinalTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU7x6205_PreTest_Error)
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' result is replaced before the Try, so the caller holds a fresh Result even when an exception
    ''' escapes. Every scored outcome, 0 or 100, returns an Ok state. A low score is therefore not
    ''' treated as a failure of the unit itself.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New AssignedUnit.Result()
        Try

            'evaluation du depot
            If CType(pioResources, ResourceManager).DefaultStoreType <> Tools.Common.enuAccountType.Exchange Or CType(pioResources, ResourceManager).ConnectionType = Tools.Common.enuConnectionType.OffLine Then
                result.Score = 0
                result.Message = pioResources.GetStringValue("Html_Response_A_NotExchangeConnected") 'outlook n'est pas connecte avec un serveur Exchange
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The resource holds dialog names separated by semicolons, and only the first is used
            ' for the lookup. Split always returns at least one element, so index 0 exists even
            ' for a value with no separator.
            Dim arrayWindowNames() As String = pioResources.GetStringValue("var_dialogboxnames").Split(";"c)
            Dim handleDialogBox As IntPtr = dialogBoxTool.getHwndWindow(CStr(arrayWindowNames(0)), True, 0, False)
            ' A zero handle means the dialog is not open, so the user gets instructions instead of
            ' a check.
            If handleDialogBox.ToInt32 = 0 Then
                result.Score = 0
                result.Message = pioResources.GetStringValue("Html_Response_A") 'Merci d'ouvrir l'onglet Fichier à renseigner les informations concernant l'absence, dans l'encadré Information sur le compte
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If
            ' Uses And, so all three option lookups run. The score is 0 only when none of the
            ' three names is a checked button. For example, option unchecked, option1 missing and
            ' option2 checked makes the condition False, so the score is 100.
            If Not isCheckedButtonOutOfOffice(handleDialogBox, pioResources.GetStringValue("var_optionname")) And Not isCheckedButtonOutOfOffice(handleDialogBox, pioResources.GetStringValue("var_optionname1")) And Not isCheckedButtonOutOfOffice(handleDialogBox, pioResources.GetStringValue("var_optionname2")) Then
                result.Score = 0
                result.Message = pioResources.GetStringValue("Html_Response_B") 'Merci d'activer le Gestionnaire d'absence.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Me.pioResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU7x6205_Test_Error)
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' The success path returns Ok directly rather than calling MyBase.Test.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    ''' Restores what PreInit saved, in order: user parameters, then registry values, then final
    ''' tasks with Paths. If CommonTasks reports a problem, only the registry is restored before
    ''' returning. It is left untouched when the state is ShowDialogAndWaitForManualAction.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'on test s'il y a eu une erreur lors de l'initialisation de la au ou du test
            Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    'enregistre valeurs registry
                    My.Component.TestComplete.RestoreRegistryValues(userParams)
                End If
                Return readyState
            End If
            'restitution parametres utilisateurs
            My.Component.TestComplete.RestoreParamUser(userParams)
            'enregistre valeurs registry
            My.Component.TestComplete.RestoreRegistryValues(userParams)

            'tache finales 
            My.Component.TestComplete.FinalTasks(Me.Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU7x6205_TestComplete_Error)
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region
#Region "Private Methods"
    ''' <summary>
    ''' Finds a child of parentHandle by sNameOption. It returns True only when that window's class
    ''' name is "button" (compared in lower case) and the button reports checked. A missing window
    ''' or any other class gives False.
    ''' </summary>
    Public Function isCheckedButtonOutOfOffice(ByVal parentHandle As IntPtr, ByVal sNameOption As String) As Boolean
        TraceHelp.DebutTrace("DialogBox", "isCheckedButtonOutOfOffice")
        Dim handleWindowParent As IntPtr
        Try
            'on cherche le title de la fenetre
            handleWindowParent = dialogBoxTool.getHwndWindow(sNameOption, False, parentHandle.ToInt32(), True)

            If handleWindowParent = IntPtr.Zero Then
                Return False
            End If
            '=> pour savoir si la case a cocher est cochee on envoie un message et si c'est le cas on retourne true
            'BM_GETCHECK = 0xF0 ' 0 = The button state isn't checked.,  1 = The button state is checked. , 2 = The button state is indeterminate
            If dialogBoxTool.getWindowClassName(handleWindowParent).ToLower = "button" Then
                ' Both message parameters are zero. Only a reply of exactly 1 counts, so an
                ' indeterminate button (2) is treated as unchecked.
                If dialogBoxTool.sendHwndMessage(handleWindowParent, &HF0, New IntPtr(0), New IntPtr(0)) = 1 Then
                    Return True
                End If
            End If
            Return False
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("DialogBox", "isCheckedButtonOutOfOffice")
            Throw
        Catch ex As Exception
            ' Unlike the lifecycle methods, no ErrorNumber is set on this wrapper.
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction DialogBox.isCheckedButtonOutOfOffice pour savoir si l'option du gestionnaire d'absence est activée.", ex)
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace("DialogBox", "isCheckedButtonOutOfOffice")
            Throw exp
        End Try

    End Function
#End Region

#Region "Overrides Resources"

    ''' <summary>
    ''' Replaces pioResources with the nested ResourceManager, keyed by this type's name. The casts
    ''' in PreInit, PreTest and Test depend on this having run first.
    ''' </summary>
    Public Overrides Sub SetResource(ByVal resourceAssembly As System.Reflection.Assembly)
        pioResources = New ResourceManager(Me.GetType.Name, resourceAssembly)
    End Sub

    ''' <summary>
    ''' Extends the base resource manager with the store type and connection mode. These two values
    ''' choose both the question text and the scoring path.
    ''' </summary>
    Public Class ResourceManager
        Inherits Client.Plugin.Base.V1.AssignedUnit.ResourceManager
        ''' <summary>
        ''' Defaults are Exchange and OffLine. Until PreInit sets real values, HtmlQuery and Test
        ''' treat Outlook as not connected to Exchange.
        ''' </summary>
        Private accountType As Tools.Common.enuAccountType = Tools.Common.enuAccountType.Exchange
        Private eConnectionType As Tools.Common.enuConnectionType = Tools.Common.enuConnectionType.OffLine
        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

        ''' <summary>
        ''' Same rule as the first branch of Test. A non-Exchange store or an offline connection
        ''' selects the not-connected query text; only Exchange while not offline gets the normal
        ''' query.
        ''' </summary>
        Public Overrides ReadOnly Property HtmlQuery() As String
            Get
                If DefaultStoreType <> Tools.Common.enuAccountType.Exchange Or ConnectionType = Tools.Common.enuConnectionType.OffLine Then
                    Return GetStringValue("Html_Query_NotExchangeConnected")
                End If
                Return GetStringValue("Html_Query")
            End Get
        End Property

        Public Property DefaultStoreType() As Tools.Common.enuAccountType
            Get
                Return accountType
            End Get
            Set(ByVal value As Tools.Common.enuAccountType)
                accountType = value
            End Set
        End Property
        Public Property ConnectionType() As Tools.Common.enuConnectionType
            Get
                Return eConnectionType
            End Get
            Set(ByVal value As Tools.Common.enuConnectionType)
                eConnectionType = value
            End Set
        End Property

    End Class
#End Region

End Class
