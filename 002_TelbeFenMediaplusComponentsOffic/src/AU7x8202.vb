' Runs one Outlook exercise through the host's phases: PreInit, Init, InitComplete, PreTest, Test
' and TestComplete. PreInit checks the environment and saves the user's registry and settings.
' Init copies a source file and builds an exercise folder under the Inbox with its items.
' InitComplete records the current views, forces an ungrouped date-sorted view and empties the
' working folder. Test scores whether the learner grouped or sorted the view by sender.
' TestComplete deletes the exercise view, puts back the recorded views and restores the saved
' settings.
Imports Microsoft.Office.Core
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions
Imports System.Xml
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools

Friend Class AU7x8202
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' Error numbers, one per phase or helper. Each is set on the WindowsApplicationException that
    ''' wraps any other exception raised in that member.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x8202_PreInit_Error = 74541805
        AU7x8202_Init_Error = 74541806
        AU7x8202_InitComplete_Error = 74541807
        AU7x8202_PreTest_Error = 74541808
        AU7x8202_Test_Error = 74541809
        AU7x8202_TestComplete_Error = 74541810
        AU7x8202_isCorrectGroupField_Error = 74541811
        AU7x8202_isSortedGroupField_Error = 74541812
    End Enum

#End Region

#Region "Members"

    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser and read back in TestComplete. The
    ''' same instance must live across phases, or the restore has nothing to put back.
    ''' </summary>
    Private savedUserParameters As New UserParameters
    ''' <summary>
    ''' Shared by the phases: Init creates the exercise folder and items, InitComplete applies the
    ''' view, PreTest finds the folder and TestComplete deletes the view.
    ''' </summary>
    Private jalralorManager As New JalralorFolderManager
    Private commonTools As New Tools.Common
    Private dialogBoxTool As New DialogBox
    ''' <summary>
    ''' Snapshot of Inbox and subfolder views taken in InitComplete. It stays Nothing until then,
    ''' and restoreInitViews reads it in TestComplete.
    ''' </summary>
    Private initListView As List(Of String())

#End Region

#Region "Methods"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property
#Region "Public"

    ''' <summary>
    ''' Runs a chain of checks, each returning a ReadyState, and stops at the first one that is not
    ''' Ok. The base implementation is called only when every step succeeds.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim state As ReadyState

            state = My.Component.PreInit.initAU(Me.Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            state = My.Component.PreInit.IsValidApplication()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            state = My.Component.PreInit.IsDialogBoxClosed()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            ' Registry values are saved before CommonTasks so that TestComplete can restore them
            ' even when a later step changes them.
            My.Component.PreInit.SaveRegistryValues(savedUserParameters)

            state = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            state = My.Component.PreInit.isCorrectAccount()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            ' User parameters are saved only after the account check passes, so a wrong account
            ' leaves nothing saved here.
            My.Component.PreInit.SaveParamUser(savedUserParameters)

            ' Opens the Inbox in a maximized explorer window before the final tasks, so later
            ' phases find an active explorer.
            commonTools.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            state = My.Component.PreInit.FinalTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' WindowsApplicationException from inner calls is rethrown unchanged, while any other
            ' exception is wrapped with this phase's error number and traced first.
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x8202_PreInit_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder, then builds and shows the exercise folder.
    ''' InitComplete later empties the working folder again.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim inboxFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim state As ReadyState
        Dim filInfos As FileInfos
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            'Common tasks
            state = My.Component.Init.CommonTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If

            'Init specific
            Dim foldinfos As New FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths.Workingfolder}
            ' Source and destination file names come from the unit's resources, so changing the
            ' copied file needs only resource edits.
            filInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            foldinfos.FileInfosList.Add(filInfos)
            FileSystem.FileCopy(foldinfos, False)

            ' The folder returned here is filled from Paths and then displayed. This makes it the
            ' explorer's current folder for InitComplete.
            inboxFolder = jalralorManager.createJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
            jalralorManager.createJalralorItems(inboxFolder, Me.Paths)
            commonTools.displayFolder(inboxFolder)

            'Final tasks
            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x8202_Init_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myEx
        Finally
            ' Runs on success and failure alike and only drops the local reference.
            filInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' The order matters. Views are recorded before the JALRALOR view and the conversation rewrite
    ''' change them; otherwise TestComplete would restore the exercise's views rather than the
    ''' user's.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Dim state As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Common tasks
            state = My.Component.InitComplete.CommonTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

            'Init complete specific
            initListView = getListViews()
            ' Applies the JALRALOR message view, sorted by received date, to whatever folder the
            ' active explorer shows. That is expected to be the folder displayed in Init.
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, JalralorFolderManager.viewType.messageView, JalralorFolderManager.sort.byReceivedDate, True)
            ' Must follow applyFolderView, because it edits the explorer's current view in place.
            ' It removes any grouping so the learner starts from an ungrouped list.
            disableConversations()
            ' Runs after Init has created the items, so the copied files are no longer needed.
            commonTools.emptyTheFolder(Paths.Workingfolder)

            'Final tasks
            state = My.Component.InitComplete.FinalTasks(True)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x8202_InitComplete_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Each check returns a non-Ok state to the host at the first failure. The base PreTest is
    ''' reached only when all checks pass.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim CurrentItemFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim state As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Common tasks
            state = My.Component.PreTest.CommonTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            'PreTest specific
            state = My.Component.PreTest.hasExplorer
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            ' The application is activated before the explorer is inspected, so ActiveExplorer
            ' refers to the window the learner is using.
            My.Component.ApplicationManager.Activate(False)
            state = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer(), Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            ' The checks below run in order and stop at the first failure: the exercise folder
            ' must exist, be the active folder, hold the expected number of items and show the
            ' JALRALOR table view.
            CurrentItemFolder = jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
            state = My.Component.PreTest.FolderExists(CurrentItemFolder)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            state = My.Component.PreTest.isFolderActive(CurrentItemFolder)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            state = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(CurrentItemFolder)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            state = My.Component.PreTest.isCurrentViewActive("JALRALOR", Microsoft.Office.Interop.Outlook.OlViewType.olTableView, CurrentItemFolder)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            'PreTest completion
            state = My.Component.PreTest.FinalTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x8202_PreTest_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when every check, including FinalTasks, is Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Reads the live view of the active explorer and sets a score of 0 or 100 with a resource
    ''' message. It returns Ok in every scored case, and only exceptions signal a failure.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        Dim oTable As Microsoft.Office.Interop.Outlook.TableView = Nothing
        Dim isCorrectGroupFieldBool As Boolean, isSortedGroupFieldBool As Boolean = False

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A new Result is assigned before the Try, so the caller gets a fresh object even when the
        ' test throws.
        result = New Result

        Try

            'Test proper part
            oTable = My.Component.ApplicationManager.Application.ActiveExplorer.CurrentView
            ' Pressed state of the ribbon's ArrangeByGroup control, that is, whether the
            ' arrangement is shown in groups. It is separate from the group-by field checked next.
            isCorrectGroupFieldBool = My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.GetPressedMso("ArrangeByGroup")
            Dim correctGroupField As Boolean = isCorrectGroupField(oTable)
            isSortedGroupFieldBool = isSortedGroupField(oTable)

            ' Example: an ungrouped view sorted only by sender gives correctGroupField False and
            ' isSortedGroupFieldBool True. This condition is then false, and the next one decides
            ' the result.
            If ((Not correctGroupField) And (Not isSortedGroupFieldBool)) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                ' Sorted by sender but with ArrangeByGroup not pressed scores 0 with message A. If
                ' the view is grouped by sender, isSortedGroupFieldBool is False, because it
                ' requires zero group-by fields, so this branch is skipped.
                If ((Not isCorrectGroupFieldBool) And (isSortedGroupFieldBool)) Then
                    result.Score = 0
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If


            ' Reached when the view is grouped by sender, or sorted by sender with ArrangeByGroup
            ' pressed.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x8202_Test_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myEx
        Finally

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState
        Dim state As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Common tasks
            state = My.Component.TestComplete.CommonTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If state.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(savedUserParameters)
                End If
                Return state
            End If

            'Test complete specific
            My.Component.TestComplete.RestoreParamUser(savedUserParameters)
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox))
            restoreInitViews()
            My.Component.TestComplete.RestoreRegistryValues(savedUserParameters)

            'Final tasks
            state = My.Component.TestComplete.FinalTasks(Me.Paths)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x8202_TestComplete_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Private"

    ''' <summary>
    ''' Narrows the base Paths to this component's Paths type. If the base value holds a different
    ''' type, the cast throws.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return CType(MyBase.Paths, Paths)
        End Get
        Set(ByVal value As Paths)
            MyBase.Paths = value
        End Set
    End Property

    ''' <summary>
    ''' True only when the first group-by field is one of the two sender schema names. An ungrouped
    ''' view returns False without reading the collection.
    ''' </summary>
    Private Function isCorrectGroupField(ByVal view As Microsoft.Office.Interop.Outlook.TableView) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "isCorrectGroupField")

        Try
            ' Outlook collections are 1-based, so index 1 is the outermost grouping level. Any
            ' deeper levels are ignored.
            If view.GroupByFields.Count > 0 AndAlso (view.GroupByFields(1).ViewXMLSchemaName = "urn:schemas:httpmail:fromname" Or view.GroupByFields(1).ViewXMLSchemaName = "http://schemas.microsoft.com/mapi/proptag/0x0042001f") Then
                Return True
            Else
                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectGroupField")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x8202_isCorrectGroupField_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectGroupField")
            Throw myEx
        End Try
    End Function

    ''' <summary>
    ''' True only for an ungrouped view with exactly one sort field, and when that field is the
    ''' sender name or the ribbon's ArrangeByFrom control is pressed. Any grouping, or two sort
    ''' fields, returns False.
    ''' </summary>
    Private Function isSortedGroupField(ByVal view As Microsoft.Office.Interop.Outlook.TableView) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "isCorrectGroupField")

        Try
            ' VB's Or evaluates both sides, so GetPressedMso is always queried here. This happens
            ' once the Count checks pass.
            If view.GroupByFields.Count = 0 AndAlso view.SortFields.Count = 1 AndAlso _
               (view.SortFields(1).ViewXMLSchemaName = "urn:schemas:httpmail:fromname" _
                    Or My.Component.ApplicationManager.Application.ActiveExplorer().CommandBars.GetPressedMso("ArrangeByFrom")) Then

                Return True
            Else
                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isSortedGroupField")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x8202_isSortedGroupField_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isSortedGroupField")
            Throw myEx
        End Try
    End Function

    ''' <summary>
    ''' Returns one entry per folder in the form {folder name, view name, view XML}. Folders nested
    ''' below the Inbox's direct subfolders are not recorded.
    ''' </summary>
    Private Function getListViews() As List(Of String())

        Dim inboxFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = CType(My.Component.ApplicationManager.Application.GetNamespace("MAPI"), Microsoft.Office.Interop.Outlook.NameSpace).GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
        Dim viewInfos As New List(Of String())

        ' The Inbox's own entry comes first, and its current view is read at call time, before
        ' InitComplete changes anything.
        viewInfos.Add(New String() {inboxFolder.Name, inboxFolder.CurrentView.Name, inboxFolder.CurrentView.XML})

        For Each folder As Microsoft.Office.Interop.Outlook.MAPIFolder In inboxFolder.Folders
            viewInfos.Add(New String() {folder.Name, folder.CurrentView.Name, folder.CurrentView.XML})
        Next

        Return viewInfos
    End Function

    ''' <summary>
    ''' Replays each recorded entry through restoreView. If initListView is still Nothing because
    ''' InitComplete never ran, the loop's exception is caught and nothing is restored.
    ''' </summary>
    Private Sub restoreInitViews()
        Try
            ' restoreView catches its own errors, so one failing entry does not stop the rest from
            ' being restored.
            For Each viewInfo As String() In initListView
                restoreView(viewInfo)
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Entries are matched by folder name, first against the Inbox and then against its direct
    ''' subfolders. The recorded XML is written back into the view of the same name, then saved and
    ''' applied.
    ''' </summary>
    Private Sub restoreView(ByVal paramView As String())
        Try
            Dim inboxFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = CType(My.Component.ApplicationManager.Application.GetNamespace("MAPI"), Microsoft.Office.Interop.Outlook.NameSpace).GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
            Dim FolderName As String = paramView(0)
            Dim ViewName As String = paramView(1)
            Dim ViewXML As String = paramView(2)

            ' A subfolder whose name equals the Inbox's name is never reached, because the Inbox
            ' branch takes that entry.
            If FolderName = inboxFolder.Name Then
                If inboxFolder.Views.Item(ViewName) IsNot Nothing Then
                    inboxFolder.Views.Item(ViewName).XML = ViewXML
                    inboxFolder.Views.Item(ViewName).Save()
                    inboxFolder.Views.Item(ViewName).Apply()
                End If
            Else
                ' With duplicate subfolder names, only the first match is updated before Exit For.
                For Each folder As Microsoft.Office.Interop.Outlook.MAPIFolder In inboxFolder.Folders
                    If FolderName = folder.Name Then
                        ' If the recorded view no longer exists in the folder, the search stops
                        ' without changes.
                        If folder.Views.Item(ViewName) Is Nothing Then Exit For
                        folder.Views.Item(ViewName).XML = ViewXML
                        folder.Views.Item(ViewName).Save()
                        folder.Views.Item(ViewName).Apply()
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the active folder's current view, which at this point is the JALRALOR view just
    ''' applied. The conversation settings change only when the view XML has an arrangement
    ''' element, while grouping and ordering are always replaced.
    ''' </summary>
    Private Sub disableConversations()
        ' Works on the current view of the active explorer's current folder as a TableView. The
        ' caller must have applied the intended view first.
        Dim oTable As Microsoft.Office.Interop.Outlook.TableView = CType(CType(My.Component.ApplicationManager.Application.ActiveExplorer, Microsoft.Office.Interop.Outlook.Explorer).CurrentFolder.CurrentView, Microsoft.Office.Interop.Outlook.TableView)

        Dim xmlDoc As New XmlDocument
        ' LoadXml throws on malformed XML. That exception propagates to InitComplete, which wraps
        ' it with the InitComplete error number.
        xmlDoc.LoadXml(oTable.XML)

        ' Each conversation setting is forced whether it was present or not. A missing element is
        ' created, and an existing one has its text replaced or cleared.
        If xmlDoc.DocumentElement.SelectSingleNode("arrangement") IsNot Nothing Then
            Dim nodeArrangement As XmlNode = xmlDoc.DocumentElement.SelectSingleNode("arrangement")
            If nodeArrangement.SelectSingleNode("alwaysexpandconversations") Is Nothing Then
                nodeArrangement.AppendChild(xmlDoc.CreateElement("alwaysexpandconversations")).AppendChild(xmlDoc.CreateTextNode("0"))
            Else
                nodeArrangement.SelectSingleNode("alwaysexpandconversations").FirstChild.Value = "0"
            End If
            ' upgradetoconv is removed rather than rewritten.
            If nodeArrangement.SelectSingleNode("upgradetoconv") IsNot Nothing Then nodeArrangement.RemoveChild(nodeArrangement.SelectSingleNode("upgradetoconv"))
            ' collapseclient ends up with the text "01000000" in all three cases: existing with
            ' text, existing but empty, and missing.
            If (nodeArrangement.SelectSingleNode("collapseclient")) IsNot Nothing Then
                If (nodeArrangement.SelectSingleNode("collapseclient")).ChildNodes.Count <> 0 Then

                    nodeArrangement.SelectSingleNode("collapseclient").FirstChild.Value = "01000000"
                Else
                    nodeArrangement.SelectSingleNode("collapseclient").AppendChild(xmlDoc.CreateTextNode("01000000"))

                End If
            Else
                nodeArrangement.AppendChild(xmlDoc.CreateElement("collapseclient")).AppendChild(xmlDoc.CreateTextNode("01000000"))
            End If
            ' collapseconv always ends up present; if it had text, its first child is removed.
            If (nodeArrangement.SelectSingleNode("collapseconv")) IsNot Nothing Then
                If nodeArrangement.SelectSingleNode("collapseconv").ChildNodes.Count > 0 Then
                    nodeArrangement.SelectSingleNode("collapseconv").RemoveChild(nodeArrangement.SelectSingleNode("collapseconv").FirstChild)
                End If
            Else
                nodeArrangement.AppendChild(xmlDoc.CreateElement("collapseconv"))
            End If
        End If
        ' Dropping groupby leaves the view ungrouped, which is the starting state the learner's
        ' Test is scored against.
        If xmlDoc.DocumentElement.SelectSingleNode("groupby") IsNot Nothing Then xmlDoc.DocumentElement.RemoveChild(xmlDoc.DocumentElement.SelectSingleNode("groupby"))
        If xmlDoc.DocumentElement.SelectSingleNode("orderby") IsNot Nothing Then xmlDoc.DocumentElement.RemoveChild(xmlDoc.DocumentElement.SelectSingleNode("orderby"))
        ' The new orderby holds a single order: a heading taken from the var_fieldName resource,
        ' on the received date, typed datetime and descending.
        Dim orderby As XmlNode = xmlDoc.DocumentElement.AppendChild(xmlDoc.CreateElement("orderby")).AppendChild(xmlDoc.CreateElement("order"))
        orderby.AppendChild(xmlDoc.CreateElement("heading")).AppendChild(xmlDoc.CreateTextNode(My.Component.Resources.AuResources.GetStringValue("var_fieldName")))
        orderby.AppendChild(xmlDoc.CreateElement("prop")).AppendChild(xmlDoc.CreateTextNode("urn:schemas:httpmail:datereceived"))
        orderby.AppendChild(xmlDoc.CreateElement("type")).AppendChild(xmlDoc.CreateTextNode("datetime"))
        orderby.AppendChild(xmlDoc.CreateElement("sort")).AppendChild(xmlDoc.CreateTextNode("desc"))
        ' The XML must be assigned before Save and Apply, or the saved and displayed view would
        ' keep the old definition.
        oTable.XML = xmlDoc.OuterXml
        oTable.Save()
        oTable.Apply()
    End Sub

#End Region

#End Region


End Class
