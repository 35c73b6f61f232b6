' Runs one Outlook exercise through six lifecycle phases that depend on running in order: PreInit,
' Init, InitComplete, PreTest, Test and TestComplete. PreInit saves registry values and user
' parameters into the shared userParameters field and opens the Inbox. InitComplete creates a
' draft mail tagged with a JALRALOR user property and keeps its EntryID in entryId, which
' TestComplete later needs. Test scores the result by which of two configured dialog windows is
' open. TestComplete closes dialogs, discards and deletes the tagged draft, and puts the saved
' settings back. Each phase stops at the first helper that does not return Ok and hands that
' ReadyState back unchanged.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports Trace = TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp

Friend Class AU7x6106
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Holds the values saved in PreInit. TestComplete restores from this same instance, so it must
    ''' not be replaced between the two phases.
    ''' </summary>
    Dim userParameters As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Used only in TestComplete, to delete the tagged draft once its inspector is closed.
    ''' </summary>
    Dim jalralorManager As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.JalralorFolderManager
    Dim common As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.Common
    ''' <summary>
    ''' Window helper used in three phases: InitComplete uses it to find the inspector handle, Test
    ''' to look up and foreground the dialogs, and TestComplete to close leftover dialogs.
    ''' </summary>
    Dim dialogBox As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.DialogBox
    ''' <summary>
    ''' EntryID of the draft saved in InitComplete. It stays empty until that phase runs, and
    ''' TestComplete uses it to fetch the draft from the Drafts store.
    ''' </summary>
    Dim entryId As String = String.Empty

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Shadows the base property with the component-specific type. The getter's DirectCast throws
    ''' InvalidCastException if the base holds a Paths of another type. The setter writes through to
    ''' the base, so both views share one value.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(MyBase.Paths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property
#End Region

#Region "AssignedUnit Methods"
    ''' <summary>
    ''' Runs the pre-initialisation checks in a fixed order and returns the first non-Ok ReadyState,
    ''' so later steps such as saving settings are skipped when an earlier check fails. The base
    ''' result is returned only when every step is Ok.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim output As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            output = My.Component.PreInit.initAU(Resources)
            If output.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return output

            output = My.Component.PreInit.IsValidApplication()
            If output.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return output
            ' Checked before anything is saved, so a failure here leaves nothing for TestComplete
            ' to restore.
            output = My.Component.PreInit.IsDialogBoxClosed

            If output.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return output
            End If

            ' Registry values are captured here, before CommonTasks and the account check run, so
            ' that TestComplete can write them back from userParameters.
            My.Component.PreInit.SaveRegistryValues(userParameters)
            output = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If output.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return output

            'SPECIFIC - Check if the correct account has been created
            output = My.Component.PreInit.isCorrectAccount
            If output.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return output
            End If

            ' Saved only after the account check passes. TestComplete puts them back with
            ' RestoreParamUser.
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Opens the Inbox in a maximised explorer before FinalTasks runs.
            common.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderInbox, OutlookInterop.OlWindowState.olMaximized)
            output = My.Component.PreInit.FinalTasks()
            If output.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Trace.FinTrace(Me.GetType.ToString, "PreInit")
                Return output
            End If
        Catch ex As WindowsApplicationException
            Trace.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU7x6106_PreInit_Error
            ' System.Diagnostics.Trace is reached through Diagnostics. because the Trace alias in
            ' the imports points at TraceHelp.
            Diagnostics.Trace.TraceError("Error : " & exception.ToString)
            Trace.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exception
        End Try
        Trace.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Runs the common init tasks and then shows the Inbox folder. A non-Ok result from CommonTasks
    ''' is returned before anything is displayed.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim destDT As OutlookInterop.MAPIFolder = Nothing
        Trace.DebutTrace(Me.GetType.ToString, "Init")
        Dim info As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim folders, destFolders As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            Dim output As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            output = My.Component.Init.CommonTasks
            If output.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Trace.FinTrace(Me.GetType.ToString, "Init")
                Return output
            End If

            folders = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            folders.SourceFolder = Paths.SourceFilePath
            folders.DestinationFolder = Paths.Workingfolder
            ' GetNamespace("MAPI") returns the Outlook session, and the Inbox is taken from its
            ' default store on each call rather than cached.
            common.displayFolder(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox))
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            Trace.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU7x6106_Init_Error
            Diagnostics.Trace.TraceError("Error : " & exception.ToString)
            Trace.FinTrace(Me.GetType.ToString, "Init")
            Throw exception
        Finally
            folders = Nothing
            info = Nothing
            destFolders = Nothing
        End Try
        Trace.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Builds the item the exercise works on. The draft is created, tagged, saved, shown maximised,
    ''' and its native window handle is published, in that order.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim newMailItem As OutlookInterop.MailItem = Nothing
        Trace.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim output As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            output = My.Component.InitComplete.CommonTasks

            If output.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Trace.FinTrace(Me.GetType.ToString, "InitComplete")
                Return output
            End If
            'Creation d'un mail
            newMailItem = DirectCast(My.Component.ApplicationManager.Application.CreateItem(OutlookInterop.OlItemType.olMailItem), OutlookInterop.MailItem)

            'Tagger le mail comme l'objet à shunter
            newMailItem.UserProperties.Add("JALRALOR", OutlookInterop.OlUserPropertyType.olText)
            ' Saving gives the new item an EntryID, read on the next line. Without this save,
            ' entryId would have nothing to hold and TestComplete could not find the draft to
            ' delete it.
            newMailItem.Save()
            entryId = newMailItem.EntryID
            ' The item must be displayed before its inspector caption is used below to locate the
            ' window.
            newMailItem.Display()

            newMailItem.GetInspector.Activate()
            newMailItem.GetInspector.WindowState = OutlookInterop.OlWindowState.olMaximized

            ' Finds the inspector's native window from its caption and the rctrl_renwnd32 window
            ' class. The handle is stored in ApplicationManager.ActiveInspectorHandle for the rest
            ' of the component.
            My.Component.ApplicationManager.ActiveInspectorHandle = dialogBox.findHwndWindow(newMailItem.GetInspector.Caption, "rctrl_renwnd32")
            output = My.Component.InitComplete.FinalTasks
            If output.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Trace.FinTrace(Me.GetType.ToString, "InitComplete")
                Return output
            End If
        Catch ex As WindowsApplicationException
            Trace.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU7x6106_InitComplete_Error
            Diagnostics.Trace.TraceError("Error : " & exception.ToString)
            Trace.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exception
        Finally
            newMailItem = Nothing
        End Try
        Trace.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks that an explorer exists and that the tagged draft is still open, then maximises that
    ''' draft's window.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim destDT As OutlookInterop.MAPIFolder = Nothing
        Dim mailItem As OutlookInterop.MailItem = Nothing
        Trace.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim output As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            output = My.Component.PreTest.CommonTasks
            If output.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return output

            output = My.Component.PreTest.hasExplorer
            If output.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return output
            'On récupère une ref explorer pour avoir une ref avec la windows
            My.Component.ApplicationManager.Activate(False)

            ' Looks for an open inspector showing an item with the JALRALOR tag set in
            ' InitComplete. The result goes to isObjectOpened, and the window is resized only when
            ' that returns Ok.
            mailItem = DirectCast(common.getObjectTaggedFromInspector("JALRALOR", OutlookInterop.OlItemType.olMailItem), OutlookInterop.MailItem)

            output = My.Component.PreTest.isObjectOpened(mailItem)
            If output.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return output

            'Restoration taille de la fenètre
            mailItem.GetInspector.WindowState = OutlookInterop.OlWindowState.olMaximized
            output = My.Component.PreTest.FinalTasks()
            If output.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Trace.FinTrace(Me.GetType.ToString, "PreTest")
                Return output
            End If

        Catch ex As WindowsApplicationException
            Trace.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU7x6106_PreTest_Error
            Diagnostics.Trace.TraceError("Error : " & exception.ToString)
            Trace.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exception
        End Try
        Trace.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores by which configured dialogs are open. No dialog gives 0 with Html_Response_A. Only
    ''' the second dialog gives 0 with Html_Response_B. Every other case gives 100 with
    ''' HtmlWellDone.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.DebutTrace(Me.GetType.ToString, "Test")
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            ' The resource must hold at least two ';'-separated titles, because index 0 and index
            ' 1 are read here and in findBravo and findOther. Fewer entries raise
            ' IndexOutOfRangeException, which is wrapped as Test_Error.
            Dim dialogTitles As String() = My.Component.Resources.AuResources.GetStringValue("var_dialogboxnames").Split(";"c)

            Dim dialogBoxHandles As New List(Of IntPtr)
            ' Each title is looked up once and a zero handle is dropped, so the list ends with
            ' zero, one or two handles.
            For i As Int32 = 0 To 1
                Dim handle As IntPtr = dialogBox.getHwndWindow(dialogTitles(i), True, 0, False)
                If handle <> IntPtr.Zero Then dialogBoxHandles.Add(handle)
            Next
            ' With no dialog open, the score and message are set and the method returns straight
            ' from inside the Try.
            If dialogBoxHandles.Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' List.Find returns the default IntPtr.Zero when no handle's text matches, which
                ' is the value the test below compares against.
                Dim handleOfBravo As IntPtr = dialogBoxHandles.Find(AddressOf findBravo)
                Dim handleOfOther As IntPtr = dialogBoxHandles.Find(AddressOf findOther)

                ' Example: with only the second dialog open, handleOfBravo is Zero and
                ' handleOfOther is not, so the score is 0 and that window is brought forward. Both
                ' dialogs open, or a found handle whose text matches neither title, falls to the
                ' Else and scores 100.
                If handleOfBravo = IntPtr.Zero And handleOfOther <> IntPtr.Zero Then
                    dialogBox.setForeGroundHwnd(handleOfOther)
                    result.Score = 0
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    dialogBox.setForeGroundHwnd(handleOfBravo)
                    result.Score = 100
                    result.Message = My.Component.Resources.AuResources.HtmlWellDone
                End If
            End If
        Catch ex As WindowsApplicationException
            Trace.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU7x6106_Test_Error
            Diagnostics.Trace.TraceError("Error : " & exception.ToString)
            Trace.FinTrace(Me.GetType.ToString, "Test")
            Throw exception
        End Try
        Trace.FinTrace(Me.GetType.ToString, "Test")
        ' Reached only from the score-100 branch, because the other two outcomes return earlier.
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes the setup. On a non-Ok result from CommonTasks, only the registry restore may run:
    ''' user parameters stay unrestored and the draft stays in place.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim destDT As OutlookInterop.MAPIFolder = Nothing
        Dim mailItem As OutlookInterop.MailItem = Nothing
        Trace.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim output As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            output = My.Component.TestComplete.CommonTasks

            If output.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Retablit la config, mais pas défaut car c'est elle qui le sauve avant l'exec du test
                If output.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then My.Component.TestComplete.RestoreRegistryValues(userParameters)
                Return output
            End If

            ' Dialogs tied to Outlook's main window are closed before the draft's inspector is
            ' closed and the draft deleted.
            dialogBox.closeExcludeDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Closing with olDiscard drops unsaved edits without a prompt. This step is skipped
            ' when no inspector shows the tagged item.
            mailItem = DirectCast(common.getObjectTaggedFromInspector("JALRALOR", OutlookInterop.OlItemType.olMailItem), OutlookInterop.MailItem)

            If mailItem IsNot Nothing Then
                mailItem.Close(OutlookInterop.OlInspectorClose.olDiscard)
            End If

            ' The draft is fetched again by the EntryID kept from InitComplete, in the store
            ' holding the default Drafts folder, so it is reached even after its inspector has
            ' closed.
            mailItem = DirectCast(common.getItemFromId(entryId, My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderDrafts).StoreID), OutlookInterop.MailItem)
            jalralorManager.deleteCompleteItem(mailItem, "JALRALORMail106")

            ' Registry values are restored only after the draft is removed, and FinalTasks
            ' receives Paths last.
            My.Component.TestComplete.RestoreRegistryValues(userParameters)
            My.Component.TestComplete.FinalTasks(Paths)

        Catch ex As WindowsApplicationException
            Trace.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU7x6106_TestComplete_Error
            Diagnostics.Trace.TraceError("Error : " & exception.ToString)
            Trace.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exception
        End Try
        Trace.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Predicate for List.Find that matches when the window text contains the first title, ignoring
    ''' case. For example, a title "Setup" matches a window reading "Print setup". The resource is
    ''' read and split again on every call.
    ''' </summary>
    Private Function findBravo(ByVal lptr As IntPtr) As Boolean
        Dim texte As String = dialogBox.GetText(lptr).ToLower
        Dim lookup As String = My.Component.Resources.AuResources.GetStringValue("var_dialogboxnames")

        If texte.Contains(lookup.Split(";"c)(0).ToLower) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Same test as findBravo, but against the second ';'-separated title.
    ''' </summary>
    Private Function findOther(ByVal lptr As IntPtr) As Boolean
        Dim texte As String = dialogBox.GetText(lptr).ToLower
        Dim lookup As String = My.Component.Resources.AuResources.GetStringValue("var_dialogboxnames")
        If texte.Contains(lookup.Split(";"c)(1).ToLower) Then
            Return True
        End If

        Return False
    End Function

#End Region

#Region "Exceptions numbers"
    ''' <summary>
    ''' Numbers set on the wrapping exception when a phase fails with anything other than a
    ''' WindowsApplicationException. There is one value per phase, in consecutive order.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>PreInit, error during PreInit phase of the AssignedUnit</summary>
        AU7x6106_PreInit_Error = 42506488
        ''' <summary>Init, error during Init phase of the AssignedUnit</summary>
        AU7x6106_Init_Error = 42506489
        ''' <summary>InitComplete, error during InitComplete phase of the AssignedUnit</summary>
        AU7x6106_InitComplete_Error = 42506490
        ''' <summary>PreTest, error during PreTest phase of the AssignedUnit</summary>
        AU7x6106_PreTest_Error = 42506491
        ''' <summary>Test, error during Test phase of the AssignedUnit</summary>
        AU7x6106_Test_Error = 42506492
        ''' <summary>TestComplete, error during TestComplete phase of the AssignedUnit</summary>
        AU7x6106_TestComplete_Error = 42506493
    End Enum
#End Region
End Class
