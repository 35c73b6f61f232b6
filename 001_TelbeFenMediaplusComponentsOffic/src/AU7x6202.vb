' Runs one graded Outlook exercise through the plugin lifecycle. PreInit, Init and InitComplete
' prepare Outlook and the JALRALOR exercise folder, PreTest checks that the learner is in the
' right place, Test scores how the JALRALOR table view arranges messages, and TestComplete undoes
' the setup. Most phases call the matching My.Component helper's CommonTasks first and FinalTasks
' last, and return any ReadyState other than Ok as soon as it appears. State crosses phases
' through fields: userParameters is saved in PreInit and restored in TestComplete, and
' initListView snapshots the Inbox views in InitComplete so that TestComplete can write them back.
' Exceptions other than WindowsApplicationException are wrapped in one that carries the phase's
' number from enuExceptionNumber.
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Outlook
Imports jalralorFolder = TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.JalralorFolderManager
Imports jalralorXml = TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.ManageJalralorXml
Imports System.Xml

Friend Class AU7x6202
    Inherits AssignedUnitModel

#Region "Variables membres"
    ''' <summary>
    ''' Holds the settings captured by SaveRegistryValues and SaveParamUser in PreInit. TestComplete
    ''' hands this same instance back to RestoreParamUser and RestoreRegistryValues, so it must live
    ''' for the whole lifecycle.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Creates, looks up, styles and deletes the JALRALOR exercise folder and its view. It is used
    ''' in Init, InitComplete, PreTest and TestComplete.
    ''' </summary>
    Private jalralorManager As New Tools.JalralorFolderManager
    Private common As New Tools.Common
    Private dialogBox As New Tools.DialogBox
    ''' <summary>
    ''' Holds one entry per folder, the Inbox first and then each direct subfolder, laid out as
    ''' {folder name, current view name, view XML}. getListViews fills it in InitComplete and
    ''' restoreInitViews replays it in TestComplete. It stays Nothing if InitComplete never ran.
    ''' </summary>
    Private initListView As List(Of String())
#End Region

#Region "Proprietes"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the Outlook component's Paths type. The getter casts the base
    ''' value with CType, which throws if the base holds another type, and the setter stores the
    ''' value straight into the base.
    ''' </summary>
    Protected Shadows Property Paths() As Global.TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Get
            Return CType(MyBase.Paths, Global.TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
        End Get
        Set(ByVal value As Global.TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property
#End Region

#Region "Enumeration"
#Region "Enumération des erreurs traitées par la classe"
    ''' <summary>
    ''' Enumeration listant les erreurs gérées par la classe.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' The values are consecutive, one per method that wraps unexpected exceptions, and each
        ''' Catch block sets the value that belongs to its own method.
        ''' </summary>
        AU7x6202_PreInit_Error = &H2889960
        AU7x6202_Init_Error = &H2889961
        AU7x6202_InitComplete_Error = &H2889962
        AU7x6202_PreTest_Error = &H2889963
        AU7x6202_Test_Error = &H2889964
        AU7x6202_TestComplete_Error = &H2889965
        AU7x6202_isCorrectGroupField_Error = &H2889966
        AU7x6202_isSortedGroupField_Error = &H2889967
    End Enum
#End Region
#End Region

#Region "Methodes"
#Region "Methodes heritees de la classe Model"

#Region "Initialisation"
    ''' <summary>
    ''' Checks the environment one gate at a time and stops at the first ReadyState that is not Ok.
    ''' Because of this, the later steps, such as saving user parameters and maximising the Inbox
    ''' explorer, run only after the earlier gates pass.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try

            Dim readyState = My.Component.PreInit.initAU(Resources)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            readyState = My.Component.PreInit.IsValidApplication()
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            readyState = My.Component.PreInit.IsDialogBoxClosed()
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            ' Registry values are saved after the dialog check and before CommonTasks.
            ' TestComplete restores them from this same userParameters instance.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' execute common tasks
            readyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            readyState = My.Component.PreInit.isCorrectAccount()
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            ' User parameters are saved only once isCorrectAccount has passed. RestoreParamUser in
            ' TestComplete reads them back.
            My.Component.PreInit.SaveParamUser(userParameters)

            'OUTLOOK
            common.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)

            readyState = My.Component.PreInit.FinalTasks()
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return readyState

            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown unchanged and keeps its stack trace.
            Throw

        Catch ex As Exception

            ' Any other exception is wrapped with this class's name and the PreInit error number,
            ' logged, and then thrown.
            Dim objEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU7x6202_PreInit_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw objEx

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every gate returned Ok; the base class then supplies the final state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder, creates the JALRALOR exercise folder under
    ''' the Inbox and fills it, then displays that folder.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim firstFolder As MAPIFolder = Nothing
        Dim sourceFolder, destinationFolder As Client.Plugin.Base.Component.FolderInfos
        Dim fileInfos As Base.Component.FileInfos
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            Dim readyState = My.Component.Init.CommonTasks()
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Return readyState
            End If

            'copy files
            sourceFolder = New Client.Plugin.Base.Component.FolderInfos
            ' One FolderInfos pairs a source directory with a destination directory. Each
            ' FileInfos added to its list maps a source file name to a destination name, and both
            ' names come from resources.
            sourceFolder.SourceFolder = Paths.SourceFilePath
            sourceFolder.DestinationFolder = Paths.Workingfolder

            fileInfos = New Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            sourceFolder.FileInfosList.Add(fileInfos)
            Base.Component.FileSystem.FileCopy(sourceFolder, False)

            'créer un sous dossier JALRALOR dans le dossier d'exercice
            firstFolder = jalralorManager.createJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)
            'créer des sous-dossiers JALRALOR dans le dossier JALRALOR_DATA
            jalralorManager.createJalralorItems(firstFolder, Paths)
            ' PreTest later requires, through isFolderActive, that this folder be the active one.
            common.displayFolder(firstFolder)
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw


        Catch ex As Exception

            Dim objEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU7x6202_Init_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw objEx

        Finally
            sourceFolder = Nothing
            fileInfos = Nothing
            destinationFolder = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Finishes the setup by snapshotting the original Inbox views, styling the current folder's
    ''' view and clearing the working folder.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try

            Dim readyState = My.Component.InitComplete.CommonTasks()
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return readyState
            End If

            ' The snapshot must be taken before applyFolderView and disableConversations change
            ' any view. Taken later, TestComplete would restore the altered views instead of the
            ' originals.
            initListView = getListViews()
            ' Applies the JALRALOR message view, sorted by received date, to whichever folder the
            ' explorer shows now, which is the folder Init just passed to displayFolder.
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, jalralorFolder.viewType.messageView, jalralorFolder.sort.byReceivedDate, True)
            ' Runs after the view is applied because it edits the XML of the explorer's current
            ' view.
            disableConversations()
            ' Empties the working folder into which Init copied the exercise file.
            common.emptyTheFolder(Paths.Workingfolder)

            readyState = My.Component.InitComplete.FinalTasks()
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return readyState
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception

            Dim objEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU7x6202_InitComplete_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw objEx

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Verifies, in order, that an explorer exists and shows mail items, and that the JALRALOR
    ''' exercise folder exists, is active, holds the expected number of items and shows the JALRALOR
    ''' table view. The first state that is not Ok is returned unchanged.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim jalralorFolder As MAPIFolder = Nothing
        Dim currentItem As MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try

            Dim readyState = My.Component.PreTest.CommonTasks()
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            readyState = My.Component.PreTest.hasExplorer()
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            My.Component.ApplicationManager.Activate(False)

            readyState = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer, OlItemType.olMailItem)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If


            ' The folder is looked up again from the Inbox rather than kept from Init, and
            ' FolderExists checks the result before any other check uses it.
            jalralorFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)

            readyState = My.Component.PreTest.FolderExists(jalralorFolder)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            readyState = My.Component.PreTest.isFolderActive(jalralorFolder)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            readyState = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(jalralorFolder)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            ' Test casts the current view to TableView, so requiring the JALRALOR table view here
            ' keeps that cast from failing.
            readyState = My.Component.PreTest.isCurrentViewActive("JALRALOR", OlViewType.olTableView, jalralorFolder)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            readyState = My.Component.PreTest.FinalTasks()
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception

            Dim objEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU7x6202_PreTest_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw objEx

        Finally

            jalralorFolder = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Scores 100 or 0 from how the current table view arranges messages. Every scored outcome
    ''' returns Ok, so the grade travels in result, not in the ReadyState.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim jalralorFolder As MAPIFolder = Nothing
        Dim isFromSorted As Boolean = False
        Dim isGroupField As Boolean = False
        Dim isArrangeByFrom As Boolean
        Dim currentView As TableView = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' result is ByRef and is replaced before the Try, so the caller gets a fresh Result even
        ' when a check throws.
        result = New Interfaces.AssignedUnit.Result
        Try

            'realize needed test
            currentView = CType(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentView, TableView)
            ' The value stored in isArrangeByFrom comes from whether the ribbon's ArrangeByGroup
            ' control is pressed, and it only matters when isFromSorted is True.
            isArrangeByFrom = My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.GetPressedMso("ArrangeByGroup")
            isGroupField = isCorrectGroupField(currentView)
            isFromSorted = isSortedGroupField(currentView)
            ' isGroupField needs at least one group field while isFromSorted needs none, so at
            ' most one of them is True. If the view is grouped by fromname, the two flags are True
            ' and False, both tests fail and the score is 100. An ungrouped view with a single
            ' fromname sort and ArrangeByGroup not pressed gets response B. An ungrouped view
            ' sorted on another field with ArrangeByFrom not pressed gets response A.
            If Not isGroupField And Not isFromSorted Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf Not isArrangeByFrom And isFromSorted Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim objEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU7x6202_Test_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw objEx

        Finally
            jalralorFolder = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Undoes the setup: it restores user parameters, deletes the JALRALOR view, replays the
    ''' snapshotted Inbox views, restores registry values and then runs FinalTasks.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim readyState = My.Component.TestComplete.CommonTasks()
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then


                ' When CommonTasks asks to show a dialog and wait for manual action, the registry
                ' values are left as they are. For any other state that is not Ok they are
                ' restored first. In both cases the rest of the cleanup is skipped.
                If readyState.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return readyState
            End If


            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' The JALRALOR view is deleted before restoreInitViews rewrites the views captured in
            ' InitComplete.
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox))
            restoreInitViews()
            ' Registry values are restored after the view cleanup and before FinalTasks receives
            ' Paths.
            My.Component.TestComplete.RestoreRegistryValues(userParameters)
            My.Component.TestComplete.FinalTasks(Paths)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim objEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU7x6202_TestComplete_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw objEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region
#End Region

#Region "Methodes de la classe"
    ''' <summary>
    ''' True only when the view has at least one group-by field and the first one matches either of
    ''' the two schema names listed; later group fields are not inspected. Outlook collections are
    ''' 1-based, so Item(1) is the first field. Or evaluates both comparisons, but AndAlso has
    ''' already made sure that Item(1) exists.
    ''' </summary>
    Private Function isCorrectGroupField(ByVal view As TableView) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString(), "isCorrectGroupField")
        Try
            If view.GroupByFields.Count > 0 AndAlso (view.GroupByFields.Item(1).ViewXMLSchemaName = "urn:schemas:httpmail:fromname" Or view.GroupByFields.Item(1).ViewXMLSchemaName = "http://schemas.microsoft.com/mapi/proptag/0x0042001f") Then
                Return True
            End If
            Return False

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "isCorrectGroupField")
            Throw

        Catch ex As Exception
            Dim objEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU7x6202_isCorrectGroupField_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "isCorrectGroupField")
            Throw objEx

        End Try
    End Function

    ''' <summary>
    ''' True only for an ungrouped view with exactly one sort field, and then only when that field
    ''' is fromname or the ribbon's ArrangeByFrom control is pressed. Because Or does not
    ''' short-circuit, the ribbon state is read whenever the count conditions hold. For example, one
    ''' sort on received date with ArrangeByFrom pressed gives True, while two sort fields give
    ''' False whatever the ribbon shows.
    ''' </summary>
    Private Function isSortedGroupField(ByVal view As TableView) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString(), "isCorrectGroupField")
        Try
            If view.GroupByFields.Count = 0 AndAlso view.SortFields.Count = 1 AndAlso (view.SortFields.Item(1).ViewXMLSchemaName = "urn:schemas:httpmail:fromname" Or My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.GetPressedMso("ArrangeByFrom")) Then
                Return True
            End If
            Return False

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "isSortedGroupField")
            Throw

        Catch ex As Exception
            Dim objEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU7x6202_isSortedGroupField_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "isSortedGroupField")
            Throw objEx

        End Try
    End Function

    ''' <summary>
    ''' Captures the Inbox and each of its direct subfolders, but no deeper levels, as {name,
    ''' current view name, current view XML}, with the Inbox first. restoreView reads back exactly
    ''' this three-slot layout.
    ''' </summary>
    Private Function getListViews() As List(Of String())
        Dim MapiDefaultFolder As MAPIFolder
        Dim oFolder As MAPIFolder
        MapiDefaultFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox)

        Dim listInfos As New List(Of String())
        listInfos.Add(New String() {MapiDefaultFolder.Name, MapiDefaultFolder.CurrentView.Name, MapiDefaultFolder.CurrentView.XML})
        For Each oFolder In MapiDefaultFolder.Folders
            listInfos.Add(New String() {oFolder.Name, oFolder.CurrentView.Name, oFolder.CurrentView.XML})
        Next
        Return listInfos

    End Function

    ''' <summary>
    ''' Replays each snapshot entry. restoreView swallows its own errors, so one failing folder does
    ''' not stop the others. The outer Catch also absorbs the error when initListView is still
    ''' Nothing because InitComplete never ran.
    ''' </summary>
    Private Sub restoreInitViews()
        Dim info() As String
        Try
            For Each info In initListView
                restoreView(info)
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Finds the target folder by name, checking the Inbox first and then its direct subfolders. It
    ''' then overwrites that folder's named view with the saved XML, saves the view and applies it.
    ''' A folder that no longer matches by name is skipped, and any exception is swallowed.
    ''' </summary>
    Private Sub restoreView(ByVal paramView() As String)
        Dim nameFolder, nameView, xml As String
        Dim oEnumFolder As MAPIFolder
        Try
            Dim MapiDefaultFolder As MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox)
            nameFolder = paramView(0)
            nameView = paramView(1)
            xml = paramView(2)

            ' A subfolder that shares the Inbox's name would be matched as the Inbox here.
            If nameFolder = MapiDefaultFolder.Name Then

                If Not MapiDefaultFolder.Views.Item(nameView) Is Nothing Then
                    MapiDefaultFolder.Views.Item(nameView).XML = xml
                    MapiDefaultFolder.Views.Item(nameView).Save()
                    MapiDefaultFolder.Views.Item(nameView).Apply()
                End If

            Else
                For Each oEnumFolder In MapiDefaultFolder.Folders
                    If nameFolder = oEnumFolder.Name Then
                        If Not oEnumFolder.Views.Item(nameView) Is Nothing Then
                            oEnumFolder.Views.Item(nameView).XML = xml
                            oEnumFolder.Views.Item(nameView).Save()
                            oEnumFolder.Views.Item(nameView).Apply()
                        End If
                        ' Only the first subfolder with a matching name is restored.
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the explorer's current view XML so that conversation display is switched off and
    ''' messages are listed ungrouped, newest received first. The view is then saved and applied.
    ''' </summary>
    Private Sub disableConversations()
        Dim nodeArrangement, nodeAlwaysExpand, nodeUpgradeToConvesation, nodeCollapseClient, nodeCollapseConv As XmlNode
        Dim currentView As TableView = My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView
        Dim valueAlways, valueUpgradeToConversation, valueCollapseClient, valueCollapseConv As XmlNode
        Dim xml As New Xml.XmlDocument
        ' With no resolver set, loading the view XML resolves no external references.
        xml.XmlResolver = Nothing
        xml.LoadXml(currentView.XML)

        ' The conversation settings are changed only when the view has an arrangement element; the
        ' groupby and orderby changes further down apply either way.
        If Not xml.DocumentElement.SelectSingleNode("arrangement") Is Nothing Then

            nodeArrangement = xml.DocumentElement.SelectSingleNode("arrangement")

            ' A missing element is created with the text 0; an existing one has the value of its
            ' first child node set to 0.
            If nodeArrangement.SelectSingleNode("alwaysexpandconversations") Is Nothing Then
                nodeAlwaysExpand = nodeArrangement.AppendChild(xml.CreateElement("alwaysexpandconversations"))
                valueAlways = nodeAlwaysExpand.AppendChild(xml.CreateTextNode("0"))
            Else
                nodeArrangement.SelectSingleNode("alwaysexpandconversations").FirstChild.Value = "0"
            End If

            ' Removes one upgradetoconv element if there is one.
            If Not nodeArrangement.SelectSingleNode("upgradetoconv") Is Nothing Then
                nodeUpgradeToConvesation = nodeArrangement.RemoveChild(nodeArrangement.SelectSingleNode("upgradetoconv"))
            End If

            ' collapseclient ends up holding the text 01000000 in every case: if it had text, if
            ' it was empty (a ChildNodes.Count of zero converts to False), or if it was missing.
            If Not nodeArrangement.SelectSingleNode("collapseclient") Is Nothing Then
                If nodeArrangement.SelectSingleNode("collapseclient").ChildNodes.Count Then
                    nodeArrangement.SelectSingleNode("collapseclient").FirstChild.Value = "01000000"
                Else
                    nodeArrangement.SelectSingleNode("collapseclient").AppendChild(xml.CreateTextNode("01000000"))
                End If

            Else
                nodeCollapseClient = nodeArrangement.AppendChild(xml.CreateElement("collapseclient"))
                valueCollapseClient = nodeCollapseClient.AppendChild(xml.CreateTextNode("01000000"))
            End If

            ' collapseconv is always present afterwards: an existing one loses only its first
            ' child node, and a missing one is added empty.
            If Not nodeArrangement.SelectSingleNode("collapseconv") Is Nothing Then
                If nodeArrangement.SelectSingleNode("collapseconv").ChildNodes.Count > 0 Then
                    nodeArrangement.SelectSingleNode("collapseconv").RemoveChild(nodeArrangement.SelectSingleNode("collapseconv").FirstChild)
                End If
            Else
                nodeCollapseConv = nodeArrangement.AppendChild(xml.CreateElement("collapseconv"))
            End If
        End If

        ' SelectSingleNode finds only the first groupby and the first orderby element, so one of
        ' each is removed before the new sort is added.
        If Not xml.DocumentElement.SelectSingleNode("groupby") Is Nothing Then
            xml.DocumentElement.RemoveChild(xml.DocumentElement.SelectSingleNode("groupby"))
        End If

        If Not xml.DocumentElement.SelectSingleNode("orderby") Is Nothing Then
            xml.DocumentElement.RemoveChild(xml.DocumentElement.SelectSingleNode("orderby"))
        End If

        ' Builds a single order element: the heading text comes from the var_fieldName resource,
        ' the property is urn:schemas:httpmail:datereceived with type datetime, and the sort is
        ' desc, so the most recently received message comes first.
        Dim nodeOrderBy As XmlNode = xml.DocumentElement.AppendChild(xml.CreateElement("orderby"))
        Dim nodeOrder As XmlNode = nodeOrderBy.AppendChild(xml.CreateElement("order"))
        Dim nodeHeading As XmlNode = nodeOrder.AppendChild(xml.CreateElement("heading"))
        Dim valueHeading As XmlNode = nodeHeading.AppendChild(xml.CreateTextNode(My.Component.Resources.AuResources.GetStringValue("var_fieldName")))

        Dim nodeProp As XmlNode = nodeOrder.AppendChild(xml.CreateElement("prop"))
        Dim valueProp As XmlNode = nodeProp.AppendChild(xml.CreateTextNode("urn:schemas:httpmail:datereceived"))
        Dim nodeType As XmlNode = nodeOrder.AppendChild(xml.CreateElement("type"))
        Dim valueDate As XmlNode = nodeType.AppendChild(xml.CreateTextNode("datetime"))

        Dim nodeSort As XmlNode = nodeOrder.AppendChild(xml.CreateElement("sort"))
        Dim valueSort As XmlNode = nodeSort.AppendChild(xml.CreateTextNode("desc"))

        ' Save persists the edited XML in the view, and Apply then shows it in the explorer.
        currentView.XML = xml.OuterXml
        currentView.Save()
        currentView.Apply()
    End Sub
#End Region
#End Region

End Class
