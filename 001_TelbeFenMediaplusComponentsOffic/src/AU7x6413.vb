' Runs an Outlook exercise in which the user must create a journal entry of type "Task" with an
' attachment and the task's subject, and grades the result. The checks, setup, grading and cleanup
' are spread over the lifecycle overrides PreInit, Init, InitComplete, PreTest, Test and
' TestComplete. InitComplete creates a tagged high-importance task, records its EntryID, and
' stamps the time that later separates new journal items from old ones. Test and TestComplete find
' new journal items through getListOfNewJournalItem. That function and equalItem share the
' currentJournalItem field as the item to compare against. TestComplete deletes everything the
' exercise produced and restores the saved registry and user settings.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.My.Component
Imports OutlookInterop = Microsoft.Office.Interop.Outlook


Friend Class AU7x6413
    Inherits AssignedUnitModel

   ''' <summary>
   ''' Error codes set on the WindowsApplicationException built in each method's general catch, one
   ''' code per method; exceptions already of that type are rethrown unchanged and keep their own
   ''' code.
   ''' </summary>
   Friend Enum enuExceptionNumber As Integer
        AU7x6413_PreInit_Error = &H297DBC5
        AU7x6413_Init_Error = &H297DBC6
        AU7x6413_InitComplete_Error = &H297DBC7
        AU7x6413_PreTest_Error = &H297DBC8
        AU7x6413_Test_Error = &H297DBC9
        AU7x6413_TestComplete_Error = &H297DBCA
        AU7x6413_getListOfNewJournalItem_Error = &H297DBCB
    End Enum

    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit and read back by
    ''' RestoreRegistryValues and RestoreParamUser in TestComplete, so the same instance must live
    ''' across the whole lifecycle.
    ''' </summary>
    Private userParams As UserParameters = New UserParameters()
    ''' <summary>
    ''' Creates, looks up, applies views to and deletes the exercise folder and its tagged items;
    ''' the same olFolderTasks argument is passed in Init, Test and TestComplete so all three
    ''' address the same folder.
    ''' </summary>
    Private jalralorManager As JalralorFolderManager = New JalralorFolderManager()
    Private commonTools As Tools.Common = New Tools.Common()
    Private dialogBoxTool As DialogBox = New DialogBox()
    ''' <summary>
    ''' Item that equalItem compares against; every caller assigns it just before handing equalItem
    ''' to Exists.
    ''' </summary>
    Private currentJournalItem As OutlookInterop.JournalItem = Nothing
    ''' <summary>
    ''' Cut-off time set at the end of InitComplete; journal items whose CreationTime is later count
    ''' as created by the user. If InitComplete never ran, it keeps the default Date value (year 1),
    ''' so every journal item qualifies.
    ''' </summary>
    Private dDateInit As Date
    ''' <summary>
    ''' EntryID of the task created in InitComplete, used in TestComplete to fetch and delete that
    ''' task.
    ''' </summary>
    Private entryId As String = String.Empty


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base property to expose the Outlook-specific Paths type; the getter casts the
    ''' base value, so anything stored in MyBase.Paths must be of this type or CType throws
    ''' InvalidCastException.
    ''' </summary>
    Protected Shadows Property Paths() As Outlook.Component.Paths
        Get
            Return CType(MyBase.Paths, Outlook.Component.Paths)
        End Get
        Set(ByVal value As Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property


    ''' <summary>
    ''' Runs the environment checks in order and returns the first state that is not Ok; only when
    ''' all pass does it return the base PreInit result.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            Dim state As ReadyState = My.Component.PreInit.initAU(Me.Resources)

            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return state

            state = My.Component.PreInit.IsValidApplication()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return state

            state = My.Component.PreInit.IsDialogBoxClosed()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return state


            ' Registry values are captured before the account check and before the explorer is
            ' changed, so TestComplete can restore them even when later steps fail.
            My.Component.PreInit.SaveRegistryValues(userParams)


            state = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then

                Return state

            End If

            state = My.Component.PreInit.isCorrectAccount()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then

                Return state

            End If

            My.Component.PreInit.SaveParamUser(userParams)
            ' Shows the Inbox in a maximized explorer once the user parameters have been saved.
            commonTools.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderInbox, OutlookInterop.OlWindowState.olMaximized)

            state = My.Component.PreInit.FinalTasks()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return state
            End If

        Catch ex As WindowsApplicationException
            ' Exceptions already of this type are rethrown as is; any other exception is wrapped
            ' below with the PreInit error code and traced.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim eniex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            eniex.ErrorNumber = enuExceptionNumber.AU7x6413_PreInit_Error
            Trace.TraceError("Error : " & eniex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw eniex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim journalFolder As OutlookInterop.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim sourceFileInfos As Base.Component.FileInfos
        Dim Infos As Base.Component.FolderInfos
        Dim destinationInfos As Base.Component.FolderInfos

        Try

            Dim state As ReadyState = My.Component.Init.CommonTasks()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

                Return state
            End If

            Infos = New Base.Component.FolderInfos()
            Infos.SourceFolder = Paths.SourceFilePath
            Infos.DestinationFolder = Paths.Workingfolder

            ' Switches the explorer to the Mail module before the exercise folder is created and
            ' shown.
            ApplicationManager.Application.ActiveExplorer.CommandBars.ExecuteMso("GoToMail")

            ' Creates the exercise folder under the default Tasks folder and displays it;
            ' TestComplete removes it with deleteJalralorExerciceFolders using the same default
            ' folder.
            journalFolder = jalralorManager.createJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderTasks)
            commonTools.displayFolder(journalFolder)

            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim eniex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            eniex.ErrorNumber = enuExceptionNumber.AU7x6413_Init_Error
            Trace.TraceError("Error : " & eniex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw eniex
        Finally
            ' Runs on every exit path, including the early return and both catches.
            Infos = Nothing
            sourceFileInfos = Nothing
            destinationInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim taskItem As OutlookInterop.TaskItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            Dim state As ReadyState = My.Component.InitComplete.CommonTasks()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

                Return state
            End If


            ' Builds the task that the user is meant to turn into a journal entry; its subject
            ' comes from the subject_task resource, which findJournalItem and TestComplete also
            ' match on.
            taskItem = CType(ApplicationManager.Application.CreateItem(OutlookInterop.OlItemType.olTaskItem), OutlookInterop.TaskItem)
            taskItem.Subject = My.Component.Resources.AuResources.GetStringValue("subject_task")
            taskItem.StartDate = Today()
            ' Due two days after the start, e.g. a start on the 10th gives a due date of the 12th.
            taskItem.DueDate = Today().AddDays(2)
            taskItem.Importance = OutlookInterop.OlImportance.olImportanceHigh
            ' The user property name JALRALOR is the same tag passed later to
            ' getObjectTaggedFromFolder and getObjectTaggedFromInspector.
            taskItem.UserProperties.Add("JALRALOR", OutlookInterop.OlUserPropertyType.olText, System.Reflection.Missing.Value, System.Reflection.Missing.Value)
            ' Stores the tag string JALRALORTask413 in a MAPI property; deleteCompleteItem
            ' receives the same string for this task in TestComplete.
            taskItem.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x0099001E", "JALRALORTask413")
            taskItem.Save()
            ' EntryID is read after Save, once the item is stored, and before Move.
            entryId = taskItem.EntryID
            ' Moves the saved task into whatever folder the active explorer currently shows, then
            ' applies the category-sorted task view to that same folder.
            taskItem.Move(ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            jalralorManager.applyFolderView("JALRALOR", ApplicationManager.Application.ActiveExplorer.CurrentFolder, JalralorFolderManager.viewType.taskView, JalralorFolderManager.sort.byCategory, False)
            ' Stamped after the task is created, so only journal items made after setup count as
            ' new in getListOfNewJournalItem.
            dDateInit = Now

            ApplicationManager.Application.ActiveExplorer.CommandBars.ExecuteMso("GotoTasks")


            state = My.Component.InitComplete.FinalTasks()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim eniex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            eniex.ErrorNumber = enuExceptionNumber.AU7x6413_InitComplete_Error
            Trace.TraceError("Error : " & eniex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw eniex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try


            Dim state As ReadyState = My.Component.PreTest.CommonTasks()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then Return state


            ' Stops with the returned state if the check for an Outlook explorer fails, before
            ' Outlook is activated.
            state = My.Component.PreTest.hasExplorer()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            ApplicationManager.Activate(False)

            state = My.Component.PreTest.FinalTasks()
            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim eniex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            eniex.ErrorNumber = enuExceptionNumber.AU7x6413_PreTest_Error
            Trace.TraceError("Error : " & eniex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw eniex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades in three steps, each failure giving score 0 and its own message: no new journal item
    ''' (A), none matching findJournalItem (B), no tagged task in the exercise folder (C); otherwise
    ''' score 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim journalItem As OutlookInterop.JournalItem = Nothing
        Dim journalFolder As OutlookInterop.MAPIFolder = Nothing
        Dim colJournalItem As New List(Of OutlookInterop.JournalItem)
        Dim taskItem As OutlookInterop.TaskItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' Result is created before any check, so the ByRef caller always receives an object, even
        ' on an early return.
        result = New AssignedUnit.Result()

        Try

            colJournalItem = getListOfNewJournalItem()

            If colJournalItem.Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Brings forward the first new journal item whose inspector is open, whether or not it
            ' meets the grading criteria.
            journalItem = colJournalItem.Find(AddressOf inspectorOpenened)
            If Not journalItem Is Nothing Then journalItem.GetInspector.Activate()

            ' Picks the first new journal item that has at least one attachment, Type "Task" and
            ' the exercise subject.
            journalItem = colJournalItem.Find(AddressOf findJournalItem)

            If journalItem Is Nothing Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If commonTools.isInspectorOpened(journalItem.GetInspector) Then
                journalItem.GetInspector.Activate()
            End If

            journalFolder = jalralorManager.getJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderTasks)
            ' CType of Nothing stays Nothing, so a missing tagged task reaches the check below
            ' instead of throwing.
            taskItem = CType(jalralorManager.getObjectTaggedFromFolder("JALRALOR", journalFolder), OutlookInterop.TaskItem)
            If taskItem Is Nothing Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim eniex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            eniex.ErrorNumber = enuExceptionNumber.AU7x6413_Test_Error
            Trace.TraceError("Error : " & eniex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw eniex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
        ' Returns Ok even for a score of 0; the grade travels only in result.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Restores user settings, then deletes new journal items, closes their inspectors, and deletes
    ''' matching drafts, the setup task and matching tasks. It then removes the exercise folder and
    ''' restores the registry.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim journalFolder As OutlookInterop.MAPIFolder = Nothing
        Dim colJournalItem As New List(Of OutlookInterop.JournalItem)
        Dim taskItem As OutlookInterop.TaskItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            Dim state As ReadyState = My.Component.TestComplete.CommonTasks()

            If (state.ReadyState <> ReadyState.EnuReadyState.Ok) Then

                ' When CommonTasks asks to show a dialog and wait for manual action, the registry
                ' values are left as they are; for any other non-Ok state they are restored before
                ' returning.
                If state.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then

                    My.Component.TestComplete.RestoreRegistryValues(userParams)

                End If

                Return state

            End If


            My.Component.TestComplete.RestoreParamUser(userParams)
            journalFolder = ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderJournal)
            colJournalItem = getListOfNewJournalItem()
            Dim idx As Integer = 0
            Dim mailIdx As Integer
            Dim taskIdx As Integer
            ' Walks the Journal folder from the last index down so deletions do not shift the
            ' positions still to visit. With 3 items, positions 3, 2, 1 get idx 1, 2, 3, so the
            ' tag suffix follows the reverse order.
            For itemPos As Integer = journalFolder.Items.Count To 1 Step -1
                Dim ji As Object = journalFolder.Items(itemPos)
                idx = idx + 1
                currentJournalItem = CType(ji, OutlookInterop.JournalItem)
                ' equalItem reads the currentJournalItem set just above, so an item is deleted
                ' when any new item shares its CreationTime.
                If colJournalItem.Exists(AddressOf equalItem) Then
                    If commonTools.isInspectorOpened(currentJournalItem.GetInspector) Then
                        currentJournalItem.GetInspector.Close(OutlookInterop.OlInspectorClose.olDiscard)
                    End If
                    jalralorManager.deleteCompleteItem(ji, "JALRALORDelJournal" & idx.ToString())
                End If
            Next

            ' Rebuilt after the deletions; what remains comes mostly from open inspectors, e.g.
            ' journal entries never saved to the folder.
            colJournalItem = getListOfNewJournalItem()
            ' Also counts down, since closing an inspector removes it from the Inspectors
            ' collection.
            For inspectorIndex As Integer = ApplicationManager.Application.Inspectors.Count To 1 Step -1
                Dim inspector As OutlookInterop.Inspector = ApplicationManager.Application.Inspectors(inspectorIndex)
                If TypeOf (inspector.CurrentItem) Is OutlookInterop.JournalItem Then
                    currentJournalItem = CType(inspector.CurrentItem, OutlookInterop.JournalItem)
                    If colJournalItem.Exists(AddressOf equalItem) Then
                        inspector.Close(OutlookInterop.OlInspectorClose.olDiscard)
                    End If
                End If
            Next

            ' Restrict filter matching drafts whose subject equals the exercise task subject
            ' exactly.
            Dim subjectFilter As String = "[Subject] = '" & My.Component.Resources.AuResources.GetStringValue("subject_task") & "'"

            Dim col As OutlookInterop.Items = ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderDrafts).Items.Restrict(subjectFilter)

            mailIdx = 0
            ' Counts down through the restricted collection while deleting; mailIdx numbers the
            ' tags 1, 2, … in that order.
            For colIdx As Integer = col.Count To 1 Step -1
                Dim items As Object = col.Item(colIdx)
                mailIdx = mailIdx + 1
                jalralorManager.deleteCompleteItem(items, "JALRALORMail413" & mailIdx.ToString())
            Next

            ' Closes, discarding changes, any open inspector showing a task tagged JALRALOR,
            ' before the task is fetched and deleted.
            taskItem = CType(commonTools.getObjectTaggedFromInspector("JALRALOR", OutlookInterop.OlItemType.olTaskItem), OutlookInterop.TaskItem)
            If Not taskItem Is Nothing Then taskItem.Close(OutlookInterop.OlInspectorClose.olDiscard)

            ' Fetches the setup task by the EntryID saved in InitComplete, using the StoreID of
            ' the default Drafts folder, then deletes it with its tag.
            taskItem = CType(commonTools.getItemFromId(entryId, ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderDrafts).StoreID), OutlookInterop.TaskItem)
            jalralorManager.deleteCompleteItem(taskItem, "JALRALORTask413")

            journalFolder = ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderTasks)

            taskIdx = 0
            For taskPos As Integer = journalFolder.Items.Count To 1 Step -1
                taskItem = CType(journalFolder.Items(taskPos), OutlookInterop.TaskItem)
                taskIdx = taskIdx + 1
                ' Case-insensitive subject match, so a copy named "MY TASK" is deleted when the
                ' resource reads "My Task".
                If taskItem.Subject.ToLower = My.Component.Resources.AuResources.GetStringValue("subject_task").ToLower Then
                    jalralorManager.deleteCompleteItem(taskItem, "JALRALORDelTask" & taskIdx.ToString())
                End If
            Next


            ' Deleting the exercise folder comes after the item deletions.
            jalralorManager.deleteJalralorExerciceFolders(OutlookInterop.OlDefaultFolders.olFolderTasks)


            ' Registry values are restored as the last step before FinalTasks, once cleanup has
            ' run.
            My.Component.TestComplete.RestoreRegistryValues(userParams)
            My.Component.TestComplete.FinalTasks(Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim eniex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            eniex.ErrorNumber = enuExceptionNumber.AU7x6413_TestComplete_Error
            Trace.TraceError("Error : " & eniex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw eniex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Collects journal items created after dDateInit from two sources: items open in inspectors
    ''' first, then items in the default Journal folder not already taken. Duplicates are dropped
    ''' through equalItem. Returns an empty list, not Nothing, when none qualify.
    ''' </summary>
    Private Function getListOfNewJournalItem() As List(Of OutlookInterop.JournalItem)

        Dim colJournalItem As New List(Of OutlookInterop.JournalItem)
        Dim journalItem As OutlookInterop.JournalItem = Nothing
        Dim journalFolder As OutlookInterop.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "getListOfNewJournalItem")

        Try

            ' Inspectors come first so that entries open but not yet in the Journal folder are
            ' included.
            For Each inspector As OutlookInterop.Inspector In ApplicationManager.Application.Inspectors

                If TypeOf (inspector.CurrentItem) Is OutlookInterop.JournalItem Then

                    journalItem = CType(inspector.CurrentItem, OutlookInterop.JournalItem)

                    If (journalItem.CreationTime > dDateInit) Then
                        colJournalItem.Add(CType(inspector.CurrentItem, OutlookInterop.JournalItem))
                    End If

                End If

            Next


            journalFolder = ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderJournal)

            For Each ji As Object In journalFolder.Items
                ' Sets the shared comparison item before Exists, which calls equalItem on every
                ' list entry.
                currentJournalItem = CType(ji, OutlookInterop.JournalItem)
                If Not colJournalItem.Exists(AddressOf equalItem) Then
                    ' ji is typed Object, so CreationTime is resolved late-bound here.
                    If (ji.CreationTime > dDateInit) Then
                        colJournalItem.Add(CType(ji, OutlookInterop.JournalItem))
                    End If

                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "getListOfNewJournalItem")
            Throw
        Catch ex As Exception
            Dim eniex As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewJournalItem de la classe : " & Me.GetType().ToString(), ex)
            eniex.ErrorNumber = enuExceptionNumber.AU7x6413_getListOfNewJournalItem_Error
            Trace.TraceError("Error : " & eniex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "getListOfNewJournalItem")
            Throw eniex
        Finally
            journalItem = Nothing
            journalFolder = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "getListOfNewJournalItem")

        Return colJournalItem
    End Function

    ''' <summary>
    ''' Predicate for List.Find: true when the item's inspector is currently open according to
    ''' isInspectorOpened.
    ''' </summary>
    Private Function inspectorOpenened(ByVal item As OutlookInterop.JournalItem) As Boolean

        If commonTools.isInspectorOpened(item.GetInspector) Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Treats two journal items as the same when their CreationTime values are equal; the other
    ''' item is the shared currentJournalItem, so that field must be assigned before this runs.
    ''' </summary>
    Private Function equalItem(ByVal item As OutlookInterop.JournalItem) As Boolean
        If item.CreationTime = currentJournalItem.CreationTime Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' All three tests must pass. An entry of Type "Task" with one attachment and the exact task
    ''' subject matches. The same entry with no attachment, or with Type "Phone call", does not
    ''' match.
    ''' </summary>
    Private Function findJournalItem(ByVal item As OutlookInterop.JournalItem) As Boolean

        If item.Attachments.Count = 0 Then Return False
        If item.Type <> "Task" Then Return False
        If item.Subject <> My.Component.Resources.AuResources.GetStringValue("subject_task") Then Return False

        Return True
    End Function


End Class
