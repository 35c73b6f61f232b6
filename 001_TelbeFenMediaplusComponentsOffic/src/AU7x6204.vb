' Grades an Outlook exercise in which the learner must build a search folder holding mail with
' attachments, driven through the AssignedUnitModel phases PreInit, Init, InitComplete, PreTest,
' Test and TestComplete. Init copies a working file and creates and fills an exercise folder under
' the Inbox. InitComplete applies a view to the shown folder and snapshots the default store's
' search folders into listInitFolder. Test compares the current search folders with that snapshot
' by EntryID and scores 100 only when some new one passes findAttachments, and TestComplete
' deletes those new folders and restores saved settings. The currentFolder field is shared state
' that must be set before any List.Exists call using equalItem as predicate.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports System.Reflection

''' <summary>
''' Assigned Unit  Class : AU7x6204
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
''' </history>
Friend Class AU7x6204
    Inherits AssignedUnitModel

#Region " ATTRIBUTS "
    'Instance
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Creates and fills the exercise folder in Init, applies its view in InitComplete, and finds
    ''' it again under the Inbox in TestComplete to remove that view.
    ''' </summary>
    Private jalralorManager As New Tools.JalralorFolderManager
    Private common As New Tools.Common
    Private dialogBox As New Tools.DialogBox

    ''' <summary>
    ''' Folder being matched by equalItem; a List.Exists predicate receives only the candidate item,
    ''' so the folder to compare against is passed through this field.
    ''' </summary>
    Dim currentFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
    ''' <summary>
    ''' Snapshot of the default store's search folders taken in InitComplete; it is only appended to
    ''' here, never cleared.
    ''' </summary>
    Dim listInitFolder As New Generic.List(Of Microsoft.Office.Interop.Outlook.MAPIFolder)
    ''' <summary>
    ''' Search folders absent from the snapshot; replaced wholesale by Test and again by
    ''' deleteFolderSearch.
    ''' </summary>
    Dim listFinalFolder As New Generic.List(Of Microsoft.Office.Interop.Outlook.MAPIFolder)

#End Region

#Region " CONSTANTES "
#End Region

#Region " REGION ENUMERATIONS "
    ''' <summary>
    '''   Enumération des différents codes d'erreurs liés à la classe AU7X6204, lancés comme exception
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' One consecutive error number per lifecycle phase plus one for getListOfNewFolder, set on
        ''' the WindowsApplicationException that wraps an unexpected error.
        ''' </summary>
        AU7x6204_PreInit_Error = 42506607
        AU7x6204_Init_Error = 42506608
        AU7x6204_InitComplete_Error = 42506609
        AU7x6204_PreTest_Error = 42506610
        AU7x6204_Test_Error = 42506611
        AU7x6204_TestComplete_Error = 42506612
        AU7x6204_getListOfNewFolder_Error = 42506613
    End Enum
#End Region

#Region " PROPRIETES "
    ''' <summary>
    '''   Get a Guid for AU7x6204
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property [Guid]() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Summary of Paths.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    Protected Shadows Property Paths() As Outlook.Component.Paths
        Get
            ' Delegates to the base storage, so this class and the My.Component calls given Paths
            ' read and write the same value.
            Return MyBase.Paths
        End Get
        Set(ByVal Value As Outlook.Component.Paths)
            MyBase.Paths = Value
        End Set
    End Property
#End Region

#Region " FONCTIONS PUBLIQUES "
    ''' <summary>
    ''' Runs each precondition in a fixed order and returns the first non-Ok state unchanged, so
    ''' later steps never run after a failure; only when all pass does it return the base PreInit
    ''' state.
    ''' </summary>
    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim ret As Plugin.Base.AssignedUnit.ReadyState
            ret = My.Component.PreInit.initAU(Resources)
            If ret.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ret

            ret = My.Component.PreInit.IsValidApplication()
            If ret.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ret

            ret = My.Component.PreInit.IsDialogBoxClosed()
            If ret.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ret

            ' Registry values are saved before CommonTasks touches the application, and the same
            ' userParameters instance is what TestComplete later hands to RestoreRegistryValues.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ret = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If ret.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ret

            ret = My.Component.PreInit.isCorrectAccount()
            If ret.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ret

            ' User parameters are saved only after the account check passes; TestComplete restores
            ' them from this same instance.
            My.Component.PreInit.SaveParamUser(userParameters)

            common.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)

            ret = My.Component.PreInit.FinalTasks()
            If ret.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ret
            End If

        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Les exceptions layer component sont directement transmises à l'appelant
            Throw
        Catch exc As System.Exception
            ' Any other exception is wrapped with this phase's error number and traced; a
            ' WindowsApplicationException is rethrown untouched so its own number reaches the
            ' caller.
            Dim appExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, exc)
            appExc.ErrorNumber = CInt(enuExceptionNumber.AU7x6204_PreInit_Error)
            System.Diagnostics.Trace.TraceError("Error : " + appExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw appExc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Prepares the exercise: after CommonTasks succeeds it copies one working file, creates the
    ''' exercise folder under the Inbox, fills it with items and displays it, then runs FinalTasks
    ''' and returns the base Init state.
    ''' </summary>
    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState
        Dim folderToCopy As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim FolderInfos As Base.Component.FolderInfos
        Dim FileInfos As Base.Component.FileInfos
        Dim fis As Base.Component.FolderInfos

        Try
            Dim ret As Plugin.Base.AssignedUnit.ReadyState
            ret = My.Component.Init.CommonTasks
            If ret.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")

                Return ret
            End If
            FolderInfos = New Base.Component.FolderInfos
            FolderInfos.SourceFolder = Paths.SourceFilePath
            FolderInfos.DestinationFolder = Paths.Workingfolder
            ' Only the first source/destination pair from the resources is copied, from
            ' Paths.SourceFilePath into Paths.Workingfolder.
            FileInfos = New Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(FileInfos)
            ' ...copy
            Base.Component.FileSystem.FileCopy(FolderInfos, False)
            ' Created under the Inbox. TestComplete looks it up there again by
            ' getJalralorExerciseFolder to remove the view.
            folderToCopy = jalralorManager.createJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)
            ' The items are built from Paths, so the copy above must have run first.
            jalralorManager.createJalralorItems(folderToCopy, Paths)

            common.displayFolder(folderToCopy)

            My.Component.Init.FinalTasks()

        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            ' Les exceptions layer component sont directement transmises à l'appelant
            Throw
        Catch exc As System.Exception
            Dim appExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, exc)
            appExc.ErrorNumber = CInt(enuExceptionNumber.AU7x6204_Init_Error)
            System.Diagnostics.Trace.TraceError("Error : " + appExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw appExc
        Finally
            ' Runs on every exit, including the early return and both rethrows, dropping the local
            ' references.
            fis = Nothing
            FileInfos = Nothing
            FolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Applies the exercise view and records which search folders already exist, so Test can tell
    ''' which ones the learner created afterwards.
    ''' </summary>
    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState
        Dim folderNotes As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim ret As Plugin.Base.AssignedUnit.ReadyState
            ret = My.Component.InitComplete.CommonTasks
            If ret.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ret
            End If
            ' Applies the view to whatever folder the active explorer shows at this moment, as a
            ' message view sorted by received date.
            jalralorManager.applyFolderView("JALRALOR", _
                                       DirectCast(My.Component.ApplicationManager.Application.ActiveExplorer, Microsoft.Office.Interop.Outlook._explorer).CurrentFolder, _
                                       Tools.JalralorFolderManager.viewType.messageView, _
                                       Tools.JalralorFolderManager.sort.byReceivedDate, True)


            ' Only search folders of the default store of the MAPI namespace are considered, here
            ' and in every later lookup.
            Dim folders As Microsoft.Office.Interop.Outlook.Folders = DirectCast(DirectCast(DirectCast(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook._Application).GetNamespace("MAPI"), Microsoft.Office.Interop.Outlook._NameSpace).DefaultStore, Microsoft.Office.Interop.Outlook._Store).GetSearchFolders


            ' Outlook collections are 1-based, hence 1 To Count; with no search folders the
            ' snapshot stays empty and Test then treats every search folder it finds as new.
            For index As Integer = 1 To folders.Count
                listInitFolder.Add(folders.Item(index))
            Next

            ret = My.Component.InitComplete.FinalTasks()
            If ret.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ret
            End If
        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            ' Les exceptions layer component sont directement transmises à l'appelant
            Throw
        Catch exc As System.Exception
            Dim appExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, exc)
            appExc.ErrorNumber = CInt(enuExceptionNumber.AU7x6204_InitComplete_Error)
            System.Diagnostics.Trace.TraceError("Error : " + appExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw appExc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Checks the learner's state before grading: an explorer must exist and, after activating the
    ''' application, show mail items, and hasStillAttachments must pass; the first non-Ok state is
    ''' returned as is.
    ''' </summary>
    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState
        Dim folderNotes As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            Dim ret As Plugin.Base.AssignedUnit.ReadyState
            ret = My.Component.PreTest.CommonTasks()
            If ret.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ret

            ret = My.Component.PreTest.hasExplorer
            If ret.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ret

            ' Brings the application forward before its active explorer is inspected.
            My.Component.ApplicationManager.Activate(False)

            ret = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer, OlItemType.olMailItem)
            If ret.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ret

            ret = My.Component.PreTest.hasStillAttachments
            If ret.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ret

            ret = My.Component.PreTest.FinalTasks()
            If ret.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            ' Les exceptions layer component sont directement transmises à l'appelant
            Throw
        Catch exc As System.Exception
            Dim appExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, exc)
            appExc.ErrorNumber = CInt(enuExceptionNumber.AU7x6204_PreTest_Error)
            System.Diagnostics.Trace.TraceError("Error : " + appExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw appExc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Builds a fresh result and scores by comparing search folders with the InitComplete snapshot.
    ''' Example: snapshot {A, B}, learner adds C holding three mails that all have attachments, so
    ''' getListOfNewFolder gives [C], findAttachments(C) is True and the score is 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState
        Dim folderNotes As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim oMailFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Plugin.Interfaces.AssignedUnit.Result

        Try
            listFinalFolder = getListOfNewFolder()

            ' No new search folder at all: score 0 with the first response text, still returned as
            ' an Ok state.
            If listFinalFolder.Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf listFinalFolder.Exists(AddressOf findAttachments) = False Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If

        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            ' Les exceptions layer component sont directement transmises à l'appelant
            Throw

        Catch exc As System.Exception
            Dim appExc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, exc)
            appExc.ErrorNumber = CInt(enuExceptionNumber.AU7x6204_Test_Error)
            System.Diagnostics.Trace.TraceError("Error : " + appExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw appExc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after grading: restores user parameters, deletes search folders not in the
    ''' snapshot, removes the exercise view, restores registry values and runs FinalTasks with
    ''' Paths.
    ''' </summary>
    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState
        Dim folderNotes As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim SearchFolders As Microsoft.Office.Interop.Outlook.Folders = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim ret As Plugin.Base.AssignedUnit.ReadyState
            ret = My.Component.TestComplete.CommonTasks
            If ret.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks is not Ok, the registry is still restored unless the state asks
                ' for a dialog and manual action; either way the state is returned without
                ' deleting folders or removing the view.
                If ret.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    'restauration des clés du registre
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)

                End If
                Return ret
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            SearchFolders = DirectCast(DirectCast(DirectCast(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook._Application).GetNamespace("MAPI"), Microsoft.Office.Interop.Outlook._NameSpace).DefaultStore, Microsoft.Office.Interop.Outlook._Store).GetSearchFolders


            ' Count is read once; each deleteFolderSearch call recomputes the new folders itself.
            ' Example: three search folders with one new one gives three calls, the first deletes
            ' it and the next two find nothing left to delete.
            For index1 As Integer = SearchFolders.Count To 1 Step -1
                deleteFolderSearch()
            Next

            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox))

            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            My.Component.TestComplete.FinalTasks(Paths)
        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            ' Les exceptions layer component sont directement transmises à l'appelant
            Throw

        Catch exc As System.Exception
            Dim appExc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, exc)
            appExc.ErrorNumber = CInt(enuExceptionNumber.AU7x6204_TestComplete_Error)
            System.Diagnostics.Trace.TraceError("Error : " + appExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw appExc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

#End Region

#Region " FONCTIONS PRIVEES "
    ''' <summary>
    ''' Walks the default store's search folders and returns those whose EntryID matches no snapshot
    ''' entry; as a side effect currentFolder is left on the last folder visited.
    ''' </summary>
    Private Function getListOfNewFolder() As List(Of Microsoft.Office.Interop.Outlook.MAPIFolder)
        Dim SearchFolders As Microsoft.Office.Interop.Outlook.Folders = Nothing
        Dim newFolders As New List(Of Microsoft.Office.Interop.Outlook.MAPIFolder)
        TraceHelp.DebutTrace(Me.GetType.ToString, "getListOfNewFolder")
        Try

            SearchFolders = DirectCast(DirectCast(DirectCast(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook._Application).GetNamespace("MAPI"), Microsoft.Office.Interop.Outlook._NameSpace).DefaultStore, Microsoft.Office.Interop.Outlook._Store).GetSearchFolders
            For iCount1 As Integer = 1 To SearchFolders.Count
                ' Must be assigned before Exists, because equalItem compares each snapshot entry
                ' against this field.
                currentFolder = SearchFolders.Item(iCount1)

                If listInitFolder.Exists(AddressOf equalItem) = False Then
                    newFolders.Add(currentFolder)
                End If

            Next
        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewFolder")
            ' Les exceptions layer component sont directement transmises à l'appelant
            Throw

        Catch exc As System.Exception
            Dim appExc As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewFolder de la classe : " + Me.GetType.ToString, exc)
            appExc.ErrorNumber = CInt(enuExceptionNumber.AU7x6204_getListOfNewFolder_Error)
            System.Diagnostics.Trace.TraceError("Error : " + appExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewFolder")
            Throw appExc

        Finally
            SearchFolders = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewFolder")

        Return newFolders
    End Function

    ''' <summary>
    ''' Predicate for List.Exists: True when the candidate has the same EntryID as currentFolder;
    ''' folders are matched by EntryID, not by object reference.
    ''' </summary>
    Private Function equalItem(ByVal item As Microsoft.Office.Interop.Outlook.MAPIFolder) As Boolean
        If item.EntryID = currentFolder.EntryID Then

            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' A folder qualifies only if it has items and every mail item in it carries an attachment.
    ''' Example: two mails with attachments and one without gives False at the third mail; an empty
    ''' folder gives False at once.
    ''' </summary>
    Private Function findAttachments(ByVal Folder As Microsoft.Office.Interop.Outlook.MAPIFolder) As Boolean
        Dim iCount As Integer = 0
        Dim oObject As Object = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "findAttachments")
        If Folder.Items.Count = 0 Then
            TraceHelp.FinTrace(Me.GetType.ToString, "findAttachments")
            Return False
        End If
        ' Items that are not MailItem are skipped, so they neither qualify nor disqualify the
        ' folder.
        For Each appointment As Object In Folder.Items
            If TypeOf (appointment) Is Microsoft.Office.Interop.Outlook.MailItem Then
                Dim mailItem As Microsoft.Office.Interop.Outlook.MailItem
                mailItem = DirectCast(appointment, MailItem)
                ' A mail counts as having an attachment if its Attachments collection is non-empty
                ' or its hasattachment property is True; AndAlso reads the property only when the
                ' count is zero.
                If mailItem.Attachments.Count = 0 AndAlso CBool(mailItem.PropertyAccessor.GetProperty("urn:schemas:httpmail:hasattachment")) = False Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "findAttachments")
                    Return False
                End If
            End If
        Next
        TraceHelp.FinTrace(Me.GetType.ToString, "findAttachments")
        Return True

    End Function

    ''' <summary>
    ''' Deletes every search folder of the default store that is not in the InitComplete snapshot.
    ''' </summary>
    Private Sub deleteFolderSearch()
        Dim SearchFolders As Microsoft.Office.Interop.Outlook.Folders = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "deleteFolderSearch")
        Try
            SearchFolders = DirectCast(DirectCast(DirectCast(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook._Application).GetNamespace("MAPI"), Microsoft.Office.Interop.Outlook._NameSpace).DefaultStore, Microsoft.Office.Interop.Outlook._Store).GetSearchFolders
            listFinalFolder = getListOfNewFolder()

            ' Iterates from the end so that deleting a folder does not shift the indexes of
            ' folders not yet visited.
            For iCount1 As Integer = SearchFolders.Count To 1 Step -1

                currentFolder = DirectCast(SearchFolders.Item(iCount1), Microsoft.Office.Interop.Outlook.MAPIFolder)

                If listFinalFolder.Exists(AddressOf equalItem) Then
                    currentFolder.Delete()
                End If
            Next

        Catch exc As System.Exception
            System.Diagnostics.Trace.TraceError("Error : " + exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "deleteFolderSearch")

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "deleteFolderSearch")
    End Sub

    ''' <summary>
    ''' Reads the Attachments property by late binding through reflection, returning Nothing when
    ''' the member is missing or the call throws.
    ''' </summary>
    Private Function getAttachments(ByVal oObject As Object) _
    As Object

        Dim oAttachments As Object
        TraceHelp.DebutTrace(Me.GetType.ToString, "getAttachments")
        Try
            oAttachments = oObject.GetType.InvokeMember( _
                "Attachments", BindingFlags.GetProperty, Nothing, _
                oObject, New Object() {})

        Catch exc As System.Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "getAttachments")

            oAttachments = Nothing

        Finally

            TraceHelp.FinTrace(Me.GetType.ToString, "getAttachments")

        End Try

        Return oAttachments
    End Function

#End Region


End Class
