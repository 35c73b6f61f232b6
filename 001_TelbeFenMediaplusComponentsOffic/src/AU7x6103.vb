' Runs one Outlook exercise through a fixed lifecycle of phases, from PreInit through
' TestComplete, and scores whether the user handled a tagged mail correctly. PreInit checks the
' environment and saves user and registry settings. Init copies a source file and builds a custom
' folder filled with items. InitComplete applies a view to that folder, and PreTest confirms the
' folder and its tagged item are in place. Test scores the result, and TestComplete restores the
' saved settings and removes the view. The same savedUserParameters and jalralorManager instances
' carry state from the early phases to the later ones, so the phases must run in this order on one
' instance.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools

''' <summary>
''' Each phase returns the first ReadyState from a helper that is not OK; otherwise it ends by
''' returning the base class result for that phase.
''' </summary>
Friend Class AU7x6103
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser, and read back in TestComplete, so
    ''' it must live as long as the instance between those phases.
    ''' </summary>
    Private savedUserParameters As New UserParameters
    ''' <summary>
    ''' Used across phases: Init creates the exercise folder and its items, InitComplete applies its
    ''' view, PreTest and Test look it up again, and TestComplete deletes the view.
    ''' </summary>
    Private jalralorManager As New JalralorFolderManager
    Private commonTools As New Tools.Common

    ''' <summary>
    ''' One error number per lifecycle phase, set on the wrapped WindowsApplicationException so a
    ''' logged failure shows which phase raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x6103_PreInit_Error = 42506470
        AU7x6103_Init_Error = 42506471
        AU7x6103_InitComplete_Error = 42506472
        AU7x6103_PreTest_Error = 42506473
        AU7x6103_Test_Error = 42506474
        AU7x6103_TestComplete_Error = 42506475
    End Enum

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
    ''' <summary>
    ''' Hides the base property with a protected pass-through, so reads and writes still go to the
    ''' base class storage.
    ''' </summary>
    Protected Shadows Property Paths() As Outlook.Component.Paths
        Get
            Return MyBase.Paths
        End Get
        Set(ByVal value As Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property
#End Region
#Region "Initialisation"
    ''' <summary>
    ''' Runs the environment checks in order and stops at the first non-OK state. Registry values
    ''' are saved before CommonTasks and the account check, and user parameters after them. Outlook
    ''' then shows the Inbox maximized before the final tasks run.
    ''' </summary>
    Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            '---------------------------------------------------------------------------------
            'Initialiser l'unite d'affectation
            '---------------------------------------------------------------------------------
            Dim RdtState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' A non-OK state is handed back to the caller as is, and no later step of this phase
            ' runs.
            If RdtState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then Return RdtState

            '------------------------------------------------------------------------------------------
            ' Is application correct (office application and professionnal edition)
            '-----------------------------------------------------------------------------------------
            RdtState = My.Component.PreInit.IsValidApplication()
            If RdtState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then Return RdtState

            '-----------------------------------------------------------------------------------------
            'Check no dialog window is displayed
            '-----------------------------------------------------------------------------------------
            RdtState = My.Component.PreInit.IsDialogBoxClosed()
            If RdtState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then Return RdtState

            '-----------------------------------------------------------------------------------------
            ' Saves registry values for all users
            '-----------------------------------------------------------------------------------------
            My.Component.PreInit.SaveRegistryValues(savedUserParameters)

            '----------------------------------------------------------------------------------------
            'Common tasks
            '----------------------------------------------------------------------------------------
            RdtState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If RdtState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then Return RdtState

            '-----------------------------------------------------------------------------------------
            'Check if the right account is set
            '-----------------------------------------------------------------------------------------
            RdtState = My.Component.PreInit.isCorrectAccount()
            If RdtState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then Return RdtState

            '-----------------------------------------------------------------------------------------
            ' Save user param
            '------------------------------------------------------------------------------------------
            My.Component.PreInit.SaveParamUser(savedUserParameters)

            '-----------------------------------------------------------------------------------------
            ' Display explorer
            '------------------------------------------------------------------------------------------
            commonTools.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            '-----------------------------------------------------------------------------------------
            'Final tasks
            '-----------------------------------------------------------------------------------------
            RdtState = My.Component.PreInit.FinalTasks()
            ' In a single-line If, both statements after Then are conditional, so the closing
            ' trace and the early return happen only when FinalTasks is not OK.
            If RdtState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then _
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return RdtState

        Catch ex As WindowsApplicationException
            ' Exceptions already of the plugin type are rethrown with their own error number,
            ' after closing the trace.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with this phase's error number, logged through Trace,
            ' and thrown. The original exception stays as the inner exception.
            Dim WinError As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            WinError.ErrorNumber = enuExceptionNumber.AU7x6103_PreInit_Error
            Trace.TraceError("Error : " & WinError.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WinError
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success, the final state comes from the base class rather than from the helpers
        ' called above.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Prepares the exercise content. It copies one file from the source path to the working
    ''' folder, creates the exercise folder under the Inbox, fills it with items using Paths, and
    ''' displays it. That display matters because InitComplete applies its view to whatever folder
    ''' the active explorer is showing.
    ''' </summary>
    Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim FileInfos2move As Client.Plugin.Base.Component.FileInfos
        Dim ListFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim OtherFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            '--------------------------------------------------------------------------------------------------
            'Initialisation des variables standards
            '--------------------------------------------------------------------------------------------------
            Dim RdtState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks()
            ' Because this is a single-line If with a colon, the trace and the return both run
            ' only when CommonTasks fails.
            If RdtState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then _
            TraceHelp.FinTrace(Me.GetType.ToString, "Init") : Return RdtState

            '-----------------------------------------------------------------------------------------------------------
            'copy all files
            '-----------------------------------------------------------------------------------------------------------
            ListFolderInfos = New Client.Plugin.Base.Component.FolderInfos()
            ' The copy goes from the component's source path into its working folder. InitComplete
            ' later empties that working folder.
            ListFolderInfos.SourceFolder = Paths.SourceFilePath
            ListFolderInfos.DestinationFolder = Paths.Workingfolder

            ' The source and destination file names come from resource keys, not literals, so
            ' changing the copied file means editing the resources.
            FileInfos2move = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))

            ListFolderInfos.FileInfosList.Add(FileInfos2move)
            ' Copies every FileInfos entry in the list; here there is exactly one.
            Client.Plugin.Base.Component.FileSystem.FileCopy(ListFolderInfos, False)

            '------------------------------------------------------------------------------------------------------------
            'Set jalralor items in the jalralor folder
            '------------------------------------------------------------------------------------------------------------
            jalralorFolder = jalralorManager.createJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
            ' Item creation needs the folder returned just above, so folder creation must come
            ' first.
            jalralorManager.createJalralorItems(jalralorFolder, Paths)

            '------------------------------------------------------------------------------------------------------
            'Display the jalralor folder
            '-------------------------------------------------------------------------------------------------------
            commonTools.displayFolder(jalralorFolder)

            '-----------------------------------------------------------------------------------------------------------
            'Final tasks
            '---------------------------------------------------------------------------------------------------------
            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim WinError As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            WinError.ErrorNumber = enuExceptionNumber.AU7x6103_Init_Error
            Trace.TraceError("Error : " & WinError.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WinError
        Finally
            ' Clears the local references whether the phase succeeds or throws.
            ListFolderInfos = Nothing
            FileInfos2move = Nothing
            OtherFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Runs CommonTasks first. It then applies the message view named "JALRALOR", sorted by
    ''' received date, to the active explorer's current folder, which is the exercise folder only
    ''' because Init displayed it. Last, it empties the working folder filled by Init's copy and
    ''' runs FinalTasks.
    ''' </summary>
    Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim RdtState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()

            If RdtState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete") : Return RdtState

            '----------------------------------------------------------------------------------------------------------
            'Apply the custom view of the jalralor folder
            '---------------------------------------------------------------------------------------------------------
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, JalralorFolderManager.viewType.messageView, JalralorFolderManager.sort.byReceivedDate, True)

            '--------------------------------------------------------------------------------------------------------
            'Empty the working folder
            '------------------------------------------------------------------------------------------------------
            commonTools.emptyTheFolder(Paths.Workingfolder)

            '----------------------------------------------------------------------------------------------
            'Destroy objects
            '----------------------------------------------------------------------------------------------
            RdtState = My.Component.InitComplete.FinalTasks()
            ' The trace and the return both belong to the single-line If, so they run only on a
            ' non-OK FinalTasks state.
            If RdtState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then _
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete") : Return  RdtState

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim WinError As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            WinError.ErrorNumber = enuExceptionNumber.AU7x6103_InitComplete_Error
            Trace.TraceError("Error : " & WinError.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WinError
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region
#Region "Action"
    ''' <summary>
    ''' Checks that the user's work can be scored. It requires a working explorer, activates
    ''' Outlook, and confirms the exercise folder exists. The folder must also hold the expected
    ''' item count and contain the item tagged "mail-4".
    ''' </summary>
    Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim RdtState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()

            ' Early returns here leave without the closing trace call.
            If RdtState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then  Return RdtState

            ' check if an explorer is ok
            RdtState = My.Component.PreTest.hasExplorer()
            If RdtState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then  Return RdtState

            ' activate outlook
            My.Component.ApplicationManager.Activate(False)

            ' Looks the folder up again through the manager instead of keeping a reference from
            ' Init, so each phase reads the folder as it is now.
            jalralorFolder = jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)

            ' Check if jalralor folder exists in folder 
            RdtState = My.Component.PreTest.FolderExists(jalralorFolder)
            If RdtState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then  Return RdtState

            ' check the number of items in the jalralor folder
            RdtState = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(jalralorFolder)
            ' The expected count is decided inside the helper; this method only passes the folder.
            If RdtState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then  Return RdtState

            ' check that the item with the tag mail-4 is in the jalralor view
            RdtState = My.Component.PreTest.hasCorrectItemInFolder("mail-4", jalralorFolder, True)
            ' The tag string must match the one used in Test, or PreTest and Test would check
            ' different items.
            If RdtState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then  Return RdtState

            RdtState = My.Component.PreTest.FinalTasks()
            If RdtState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then _
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return RdtState

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim WinError As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            WinError.ErrorNumber = enuExceptionNumber.AU7x6103_PreTest_Error
            Trace.TraceError("Error : " & WinError.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WinError
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the exercise and always returns an OK ReadyState; the pass or fail outcome is carried
    ''' only in result.Score, which is 0 or 100, and result.Message. The checks run in a fixed order
    ''' and the first failure decides the message. No open "mail-4" item gives response A. An item
    ''' outside the exercise folder gives C. Any unread mail in the folder gives B.
    ''' </summary>
    Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim objectWasMoved As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Dim item As Object

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The ByRef result is always replaced by a new object, so a caller's earlier Result is
        ' discarded, even when an exception follows.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            ' check that the item with the tag mail-4 is in the jalralor view
            jalralorFolder = jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
            ' The tagged mail is found through an open inspector window, so a mail that exists but
            ' is not open counts as missing.
            objectWasMoved = commonTools.getObjectTaggedFromInspector("mail-4", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
            ' Missing item: score 0 with response A, and the remaining checks are skipped.
            If objectWasMoved Is Nothing Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            ElseIf TypeOf (objectWasMoved.Parent) Is Microsoft.Office.Interop.Outlook.MAPIFolder Then
                ' Paths are compared after ToLower, so they match regardless of case. For example,
                ' a parent path that differs from the exercise folder path only in letter case
                ' still continues the test.
                If CType(objectWasMoved.Parent, Microsoft.Office.Interop.Outlook.MAPIFolder).FolderPath.ToLower = jalralorFolder.FolderPath.ToLower Then
                    ' continue the test
                Else
                    result.Score = 0
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
                End If
            Else
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            'check read items 
            For Each item In jalralorFolder.Items
                ' Only MailItem entries are checked; items of other types in the folder are
                ' skipped and cannot fail the read check.
                If TypeOf item Is Microsoft.Office.Interop.Outlook.MailItem Then
                    ' A single unread mail fails the exercise with response B. For example, if all
                    ' items but one are read, the score is still 0.
                    If CType(item, Microsoft.Office.Interop.Outlook.MailItem).UnRead Then
                        result.Score = 0
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
                    End If
                End If
            Next

            ' Each GetInspector call returns the inspector for the mail, which is then brought to
            ' the front and maximized so the user sees the passed item.
            CType(objectWasMoved.GetInspector, Microsoft.Office.Interop.Outlook.Inspector).Activate()
            CType(objectWasMoved.GetInspector, Microsoft.Office.Interop.Outlook.Inspector).WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized

            ' This is reached only when the item was open, sits in the exercise folder, and every
            ' mail there is read.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim WinError As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString), ex)
            WinError.ErrorNumber = enuExceptionNumber.AU7x6103_Test_Error
            Trace.TraceError("Error : " & WinError.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WinError
        Finally
            jalralorFolder = Nothing
            objectWasMoved = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
    End Function

    ''' <summary>
    ''' Undoes PreInit and InitComplete using the state kept on this instance. It restores the user
    ''' parameters, deletes the custom view from the exercise folder, restores the registry values
    ''' from savedUserParameters, and then runs FinalTasks with Paths.
    ''' </summary>
    Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim RdtState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            ' When CommonTasks is not OK, registry values are restored before returning, unless
            ' the state is ShowDialogAndWaitForManualAction. In that case the state is returned
            ' without restoring anything.
            If RdtState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                If RdtState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction _
                Then My.Component.TestComplete.RestoreRegistryValues(savedUserParameters)
                Return RdtState
            End If

            '-----------------------------------------------------------------------------------------
            ' Restore user param in context outlook
            '------------------------------------------------------------------------------------------
            My.Component.TestComplete.RestoreParamUser(savedUserParameters)

            '--------------------------------------------------------------------------------------------------
            'Delete custom view
            '-------------------------------------------------------------------------------------------------
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox))

            '-----------------------------------------------------------------------------------------
            ' Restore values keys
            '------------------------------------------------------------------------------------------
            My.Component.TestComplete.RestoreRegistryValues(savedUserParameters)

            '-----------------------------------------------------------------------------------------
            'Final tasks
            '-----------------------------------------------------------------------------------------
            My.Component.TestComplete.FinalTasks(Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim WinError As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            WinError.ErrorNumber = enuExceptionNumber.AU7x6103_TestComplete_Error
            Trace.TraceError("Error : " & WinError.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WinError
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' On success, the result comes from the base class TestComplete.
        Return MyBase.TestComplete()
    End Function
#End Region
End Class
