' Runs one Outlook exercise through six phase overrides, PreInit, Init, InitComplete, PreTest,
' Test and TestComplete, which share state through fields. Each phase calls its My.Component
' helpers and returns the first ReadyState that is not Ok. InitComplete creates and saves a mail
' item tagged with a JALRALOR user property and keeps its EntryID in entryId. PreTest and
' TestComplete find that item again through the tag, and TestComplete then deletes it through the
' stored EntryID. Test scores the run by which of two configured dialog boxes is open. Any other
' exception is wrapped with a phase-specific number.
Imports System.Threading
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.My.Component

Friend Class AU7x8107
    Inherits AssignedUnitModel

    ''' <summary>
    ''' PreInit saves registry values and user parameters into this instance, and TestComplete
    ''' restores them from it, so the same instance must live across all phases.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private jalralorManager As New Tools.JalralorFolderManager
    Private common As New Tools.Common
    Private dialogBox As New Tools.DialogBox
    ''' <summary>
    ''' Empty until InitComplete saves the new mail item. TestComplete reads it to find that item
    ''' for deletion, so InitComplete must run first.
    ''' </summary>
    Private entryId As String = String.Empty

#Region "Assigned Unit"

    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return New Guid
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths to give typed access to Component.Paths. The getter uses CType, so it
    ''' throws InvalidCastException if the base holds a non-Nothing value of another type.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return CType(MyBase.Paths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region "Initialization methods"
    ''' <summary>
    '''    Make actions for initializing the execution of the assigned unit
    ''' </summary>
    ''' <returns>ReadyState object</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            'Check if graphic interface is available
            Dim rdsInitAU = My.Component.PreInit.initAU(Resources)
            If rdsInitAU.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return rdsInitAU
            End If

            ' Each check returns its ReadyState as soon as it is not Ok. Registry values are
            ' therefore saved only once the UI, application and dialog-box checks pass, and the
            ' user parameters only after the account check also passes.
            Dim rdsValidApplication = My.Component.PreInit.IsValidApplication()
            If rdsValidApplication.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rdsValidApplication
            Dim rdsDialogBoxClosed = My.Component.PreInit.IsDialogBoxClosed()
            If rdsDialogBoxClosed.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rdsDialogBoxClosed

            'Save registry, parameters or preferences
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Make commont tasks for testing
            Dim rdsCommonTasks = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If rdsCommonTasks.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rdsCommonTasks

            'Check if correct account is available
            Dim rdsCheckAccount = My.Component.PreInit.isCorrectAccount()
            If rdsCheckAccount.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rdsCheckAccount

            'Save inital parameters user 
            My.Component.PreInit.SaveParamUser(userParameters)

            'Display explorer
            common.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            ' Runs after the Inbox explorer is shown maximized. A failing ReadyState is returned
            ' instead of the base result.
            Dim rdsFinalTasks = My.Component.PreInit.FinalTasks()
            If rdsFinalTasks.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rdsFinalTasks
            End If
        Catch winAppExcp As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim writeExcp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU7x8107_PreInit_Error}
            System.Diagnostics.Trace.TraceError("Error : " & writeExcp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw writeExcp
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every check returned Ok, so the final state comes from the base class.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    '''    Make actions for initializing the execution of the assigned unit
    ''' </summary>
    ''' <returns>ReadyState object</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            'Make common tasks
            Dim rdsCommons As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks()
            If rdsCommons.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return rdsCommons
            End If


            Dim directories As New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath,
                                                                                  .DestinationFolder = Paths.Workingfolder}

            ' Shows the default Inbox of the MAPI namespace in the explorer.
            common.displayFolder(ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox))

            ' Runs after the Inbox is displayed.
            My.Component.Init.FinalTasks()

        Catch winAppExcp As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            ' Same wrapping scheme as PreInit, with the Init-specific error number.
            Dim writeExcp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU7x8107_Init_Error}
            System.Diagnostics.Trace.TraceError("Error : " & writeExcp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw writeExcp
        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")


        Return MyBase.Init()
    End Function

    ''' <summary>
    '''    Make actions for initializing the execution of the assigned unit
    ''' </summary>
    ''' <returns>ReadyState object</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        ' Declared outside the Try so the Finally block can release the reference on every exit
        ' path, including exceptions.
        Dim newObjectItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Try
            'Commun Task InitComplete
            Dim rdsInitComplete As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If rdsInitComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return rdsInitComplete
            End If

            'Create new mail item
            newObjectItem = ApplicationManager.Application.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
            ' The "JALRALOR" user property tags this item. PreTest and TestComplete find the
            ' open item through this tag, so the name must match those calls.
            newObjectItem.UserProperties.Add("JALRALOR", Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)

            ' The item is saved before reading EntryID because Outlook assigns an EntryID only
            ' once an item is saved. TestComplete later looks the item up in the store of the
            ' default Drafts folder.
            newObjectItem.Save()
            ' Stored in a field because TestComplete needs it after the inspector has been closed.
            entryId = newObjectItem.EntryID
            newObjectItem.Display()
            newObjectItem.GetInspector.Activate()
            newObjectItem.GetInspector.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized
            ' Records the handle of the new inspector window, searched by its caption and the
            ' window class "rctrl_renwnd32", in ApplicationManager for other components.
            ApplicationManager.ActiveInspectorHandle = dialogBox.findHwndWindow(newObjectItem.GetInspector.Caption, "rctrl_renwnd32")

            ' FinalTasks gets True here, and its failure is returned before the base InitComplete
            ' runs.
            rdsInitComplete = My.Component.InitComplete.FinalTasks(True)
            If rdsInitComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return rdsInitComplete
            End If

        Catch winAppExcp As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim writeExcp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU7x8107_InitComplete_Error}
            System.Diagnostics.Trace.TraceError("Error : " & writeExcp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw writeExcp
        Finally
            ' Drops the local COM reference only. The item stays saved and open, and entryId still
            ' identifies it.
            newObjectItem = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "Test methods"

    '''<summary>
    ''' Pretest function to check pre-conditions for test
    '''</summary>
    '''<returns>ReadyState object</returns>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Dim item As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Dim rds As Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            'Commun Task InitComplete
            rds = My.Component.PreTest.CommonTasks()
            If rds.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return rds
            End If
            rds = My.Component.PreTest.hasExplorer()
            If rds.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return rds
            End If
            ' Activates the application before searching open inspectors for the tagged item.
            ApplicationManager.Activate(False)
            item = common.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
            ' item is dereferenced only after isObjectOpened returns Ok, so the maximize below
            ' runs only when the tagged item is judged open.
            rds = My.Component.PreTest.isObjectOpened(item)
            If rds.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return rds
            End If
            ' Keeps the exercise window maximized before each test attempt.
            item.GetInspector.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized

            rds = My.Component.PreTest.FinalTasks()
            If rds.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rds
            End If
        Catch winAppExcp As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim writeExcp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU7x8107_PreTest_Error}
            System.Diagnostics.Trace.TraceError("Error : " & writeExcp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw writeExcp
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    '''<summary>
    ''' Test fuction to check a results or 
    ''' advancement from the assigned unit
    ''' </summary>
    ''' <param name="result">Result that the unit ut return</param>
    ''' <returns>ReadyState object</returns>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' A fresh Result is assigned before anything else, so every return path hands back this
        ' new object.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try

            ' The resource must hold at least two names separated by ';'. With fewer, the loop
            ' below raises an index error, which is wrapped as Test_Error.
            Dim favBoxName() As String = My.Component.Resources.AuResources.GetStringValue("var_dialogboxnames").Split(CType(";", Char))
            Dim [handles] As New List(Of IntPtr)

            ' Only the first two names are searched, at index 0 and 1. Any further names in the
            ' resource are ignored.
            For i As Integer = 0 To 1
                Dim handleWindow = dialogBox.getHwndWindow(favBoxName(i), True, 0, False, "")
                If handleWindow <> IntPtr.Zero Then
                    [handles].Add(handleWindow)
                End If
            Next

            ' Neither dialog box is open, so the score is 0 with the Html_Response_SRF message.
            If [handles].Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' List.Find returns the default IntPtr, IntPtr.Zero, when no handle's window text
            ' matches, so each variable is Zero if that box was not found.
            Dim handleOfBravo = [handles].Find(AddressOf findBravo)
            Dim handleOfOther = [handles].Find(AddressOf findOther)
            ' A score of 0 is given only when the second box is open and the first is not. If
            ' both boxes are open, handleOfBravo is set, so the first box wins and the score is
            ' 100.
            If (handleOfBravo = IntPtr.Zero) And handleOfOther <> IntPtr.Zero Then

                dialogBox.setForeGroundHwnd(handleOfOther)

                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The first box's window is brought to the front before the full score is given.
            dialogBox.setForeGroundHwnd(handleOfBravo)

            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch winAppExcp As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim writeExcp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU7x8107_Test_Error}
            System.Diagnostics.Trace.TraceError("Error : " & writeExcp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw writeExcp
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
        ' Test returns an explicit Ok state rather than the base Test result.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    '''<summary>
    ''' Method which carry out the actions to execute when the test is terminated
    ''' </summary>
    ''' <returns>ReadyState object</returns>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Dim tmpItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Try
            Dim rds As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If rds.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks asks for a dialog and a manual action, registry values are left
                ' as they are. Every other non-Ok state restores them before returning.
                If rds.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return rds
            End If

            'Close the ochestor dialog box
            dialogBox.closeExcludeDialogBox(ApplicationManager.getProcess.MainWindowHandle)

            ' Puts back the user parameters that PreInit saved, before the exercise item is
            ' removed.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'Close current item
            tmpItem = common.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
            If tmpItem IsNot Nothing Then
                ' olDiscard closes the inspector without saving, so edits made during the test are
                ' not written to the item.
                tmpItem.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
            End If

            'Delete it
            tmpItem = common.getItemFromId(entryId, ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDrafts).StoreID)
            ' Removes the saved exercise mail so repeated runs do not pile up drafts.
            jalralorManager.deleteCompleteItem(tmpItem, "JALRALORMail107")
            ' Registry values are restored only after the item is deleted, on this successful
            ' path.
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            ' FinalTasks receives Paths, and its failure is returned instead of the base
            ' TestComplete result.
            rds = My.Component.TestComplete.FinalTasks(Paths)
            If rds.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rds
        Catch winAppExcp As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim writeExcp As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU7x8107_TestComplete_Error}
            System.Diagnostics.Trace.TraceError("Error : " & writeExcp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw writeExcp
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Local Methods"
    ''' <summary>
    ''' Predicate for List.Find: case-insensitive substring match of the window's text against the
    ''' first configured name. The resource is read and split again on each call.
    ''' </summary>
    Private Function findBravo(lptr As IntPtr) As Boolean
        If dialogBox.GetText(lptr).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_dialogboxnames").Split(";"c)(0).ToLower) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same match as findBravo but against the second configured name, at index 1 of the split
    ''' resource.
    ''' </summary>
    Private Function findOther(lptr As IntPtr) As Boolean
        If dialogBox.GetText(lptr).ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("var_dialogboxnames").Split(";"c)(1).ToLower) Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

#Region "Helper Methods"
    ''' <summary>
    ''' One error number per phase, set by that phase's catch-all wrapper. The values are
    ''' consecutive in phase order, from PreInit to TestComplete.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x8107_PreInit_Error = 74541658
        AU7x8107_Init_Error = 74541659
        AU7x8107_InitComplete_Error = 74541660
        AU7x8107_PreTest_Error = 74541661
        AU7x8107_Test_Error = 74541662
        AU7x8107_TestComplete_Error = 74541663
    End Enum
#End Region

End Class
