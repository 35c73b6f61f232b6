' Runs one Outlook exercise as a sequence of lifecycle phases: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. Init builds an exercise folder under Tasks. InitComplete puts a
' tagged, high-importance task into it and records the start time. Test scores the journal entries
' created after that time, and TestComplete deletes what the exercise produced and restores the
' saved settings. The phases share state through fields: the userParams instance, the recorded
' start time, the task EntryID, and currentJournalItem, which the equalItem predicate reads. Each
' phase returns early with any non-Ok state, rethrows WindowsApplicationException unchanged, and
' wraps any other exception with that phase's number from enuExceptionNumber.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Outlook
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools

Friend Class AU7x8413
    Inherits AssignedUnitModel

#Region "Variables..."

    ''' <summary>
    ''' One instance serves every phase: PreInit saves settings into it and TestComplete restores
    ''' from it, so it must not be replaced between phases.
    ''' </summary>
    Private userParams As New UserParameters
    Private jalralorManager As New JalralorFolderManager
    Private commonTools As New Tools.Common
    Private dialogBoxTool As New DialogBox
    ''' <summary>
    ''' Scratch slot read by equalItem. Each caller assigns it just before calling List.Exists,
    ''' because a predicate passed by AddressOf cannot take a second argument.
    ''' </summary>
    Private currentJournalItem As JournalItem = Nothing
    ''' <summary>
    ''' Start moment set in InitComplete. A journal item counts as new only when its CreationTime is
    ''' strictly later than this.
    ''' </summary>
    Private dDateInit As Date
    ''' <summary>
    ''' EntryID of the task made in InitComplete; TestComplete uses it to find and delete that task.
    ''' </summary>
    Private entryId As String = String.Empty

#End Region

#Region " Clsid "

    ''' <summary>
    ''' Retourne le guid de la classe décrite.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property

#End Region

#Region " Paths "

    ''' <summary>
    ''' Récupère ou affecte l'implementation de path
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' DirectCast throws InvalidCastException if the base Paths value is not a
            ' Component.Paths, so callers of Paths assume the derived type was assigned.
            Return DirectCast(MyBase.Paths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region " PreInit "

    ''' <summary>
    ''' Pré-Initialisation de la classe
    ''' </summary>
    ''' <returns>State</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim state As AssignedUnit.ReadyState

            ' The checks run in a fixed order and stop at the first non-Ok state, so later steps
            ' such as saving registry values happen only when the earlier checks pass.
            state = My.Component.PreInit.initAU(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return state

            state = My.Component.PreInit.IsValidApplication()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return state

            state = My.Component.PreInit.IsDialogBoxClosed()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return state

            ' Settings are saved here into userParams, before CommonTasks and the account check
            ' run; TestComplete later hands the same userParams back to RestoreRegistryValues.
            My.Component.PreInit.SaveRegistryValues(Me.userParams)

            state = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Me.Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return state

            state = My.Component.PreInit.isCorrectAccount()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return state

            ' User parameters are saved only after the account check passes; TestComplete restores
            ' them through RestoreParamUser.
            My.Component.PreInit.SaveParamUser(Me.userParams)

            ' Opens the Inbox in a maximized explorer, which the later phases use through
            ' ActiveExplorer.
            Me.commonTools.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)

            state = My.Component.PreInit.FinalTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            Dim wAEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                                        Me.GetType.ToString, ex)
            wAEx.ErrorNumber = enuExceptionNumber.AU7x8413_PreInit_Error
            Trace.TraceError("Error : " & wAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wAEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' When every check returns Ok, the result of the base PreInit becomes this phase's result.
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Initialisation de la classe
    ''' </summary>
    ''' <returns>State</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim etapeFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            Dim state As AssignedUnit.ReadyState
            ' If the shared init tasks fail, no folder is created and their state is returned as
            ' is.
            state = My.Component.Init.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If

            Dim folderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            folderInfos.DestinationFolder = Me.Paths.Workingfolder

            ' Switches the active explorer to the Mail module before the exercise folder is
            ' created and displayed.
            My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.ExecuteMso("GoToMail")
            ' Creates the exercise folder based on the default Tasks folder. PreTest and Test look
            ' it up again with the same folder type.
            etapeFolder = Me.jalralorManager.createJalralorExerciseFolder(OlDefaultFolders.olFolderTasks)
            Me.commonTools.displayFolder(etapeFolder)

            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim wAEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                        Me.GetType.ToString, ex)
            wAEx.ErrorNumber = enuExceptionNumber.AU7x8413_Init_Error
            Trace.TraceError("Error : " & wAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wAEx
        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region " InitComplete "

    ''' <summary>
    ''' InitComplete de la classe
    ''' </summary>
    ''' <returns>State</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim task As TaskItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            Dim state As AssignedUnit.ReadyState
            ' The task is created only when the shared tasks report Ok, so a non-Ok return leaves
            ' no task to clean up.
            state = My.Component.InitComplete.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

            'Creation et stockage d'une tâche 
            task = CType(My.Component.ApplicationManager.Application.CreateItem(OlItemType.olTaskItem), TaskItem)
            task.Subject = My.Component.Resources.AuResources.GetStringValue("subject_task")
            task.StartDate = Today
            ' The task is dated today and due two days later. For example, a start of March 10
            ' gives a due date of March 12.
            task.DueDate = Today.AddDays(2)
            task.Importance = OlImportance.olImportanceHigh 'Priorité haute
            ' The JALRALOR user property is the tag that Test and TestComplete look for to
            ' find this task. Without it, Test scores 0.
            task.UserProperties.Add("JALRALOR", OlUserPropertyType.olText)
            task.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x0099001E", "JALRALORTask413")
            ' The task is saved before EntryID is read, because TestComplete finds the task by
            ' this ID.
            task.Save()
            entryId = task.EntryID
            ' The target is whatever folder the explorer currently shows. It is expected to be the
            ' exercise folder Init displayed, since Test looks for the tagged task there.
            task.Move(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)
            ' Applies a task view sorted by category to that same current folder.
            Me.jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, JalralorFolderManager.viewType.taskView, JalralorFolderManager.sort.byCategory, False)

            ' Recorded after the task is saved, so the task and anything earlier never count as
            ' new. For example, with dDateInit at 10:00:01, an entry created at 10:05 counts, but
            ' one stamped exactly 10:00:01 does not, because the comparison is strict.
            dDateInit = Now

            ' Leaves the user in the Tasks module when the exercise starts.
            My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.ExecuteMso("GotoTasks")

            state = My.Component.InitComplete.FinalTasks(True)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim wAEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                        Me.GetType.ToString, ex)
            wAEx.ErrorNumber = enuExceptionNumber.AU7x8413_InitComplete_Error
            Trace.TraceError("Error : " & wAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wAEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region " PreTest "

    ''' <summary>
    ''' PreTest de la classe
    ''' </summary>
    ''' <returns>State</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim state As AssignedUnit.ReadyState
            state = My.Component.PreTest.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return state

            ' The explorer check runs before Activate, so the application is only brought forward
            ' when an explorer exists.
            state = My.Component.PreTest.hasExplorer()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return state
            My.Component.ApplicationManager.Activate(False)

            ' If the user has deleted the exercise folder, FolderExists returns a non-Ok state and
            ' PreTest stops here.
            state = My.Component.PreTest.FolderExists(Me.jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderTasks))
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return state

            state = My.Component.PreTest.FinalTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim wAEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                                        Me.GetType.ToString, ex)
            wAEx.ErrorNumber = enuExceptionNumber.AU7x8413_PreTest_Error
            Trace.TraceError("Error : " & wAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wAEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' Test de la classe
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns>State</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) _
    As AssignedUnit.ReadyState

        Dim item As JournalItem = Nothing
        Dim journal As MAPIFolder = Nothing
        Dim listOfNewItems As New List(Of JournalItem)

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The ByRef result is replaced at once, so the caller never sees a score left over from an
        ' earlier call, even when an exception follows.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try

            ' Scoring goes through three checks in order, each giving 0 with its own message: no
            ' new journal item (SRF), no matching item (A), and no tagged task left in the
            ' exercise folder (B). Only when all three pass is the score 100.
            listOfNewItems = Me.getListOfNewJournalItem()
            If listOfNewItems.Count = 0 Then
                ' --- Aucun item de créé dans la boîte des journaux
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' List.Find returns the first new item with an open inspector, and that inspector is
            ' brought to the front before the match is checked.
            item = listOfNewItems.Find(AddressOf Me.inspectorOpenened)
            If item IsNot Nothing Then
                item.GetInspector.Activate()
            End If

            ' A match needs at least one attachment, the Type "Task" and the subject_task subject;
            ' see findJournalItem.
            item = listOfNewItems.Find(AddressOf Me.findJournalItem)
            If item Is Nothing Then
                ' --- Item non créé
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' --- Item créé
            If Me.commonTools.isInspectorOpened(item.GetInspector) Then
                item.GetInspector.Activate()
            End If
            ' The exercise folder is looked up again here rather than cached, so a folder renamed
            ' or removed by the user affects the result.
            journal = Me.jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderTasks)
            ' The task created in InitComplete must still sit in the exercise folder with its
            ' JALRALOR user property. If it was moved out or lost the tag, the score is 0 with
            ' the Html_Response_B message, even when a correct journal entry exists.
            If CType(Me.jalralorManager.getObjectTaggedFromFolder("JALRALOR", journal), TaskItem) Is Nothing Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when a matching journal item exists and the tagged task is still in the
            ' exercise folder.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim wAEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
                                                        Me.GetType.ToString, ex)
            wAEx.ErrorNumber = enuExceptionNumber.AU7x8413_Test_Error
            Trace.TraceError("Error : " & wAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wAEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region " TestComplete "

    ''' <summary>
    ''' TestComplete de la classe
    ''' </summary>
    ''' <returns>State</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim inbox As MAPIFolder = Nothing
        Dim item As TaskItem = Nothing
        Dim listOfItems As New List(Of JournalItem)

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim state As AssignedUnit.ReadyState
            ' When CommonTasks asks to wait for manual action, the registry is left as it is so
            ' the cleanup can run again later. Any other non-Ok state restores it before
            ' returning.
            state = My.Component.TestComplete.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(Me.userParams)
                End If
                Return state
            End If

            My.Component.TestComplete.RestoreParamUser(Me.userParams)

            ' The variable is named inbox but holds the default Journal folder, whose items are
            ' removed below.
            inbox = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderJournal)

            ' Only journal items created after dDateInit are marked for deletion; older journal
            ' entries in the folder are kept.
            listOfItems = Me.getListOfNewJournalItem()

            ' --- Fermeture des items dans la boîte des journaux

            Dim j As Integer = 0
            ' The counter goes up for every item in the folder, not only for the ones deleted.
            ' This gives each deletion its own tag, such as JALRALORDelJournal3 for the third
            ' item.
            Dim journalObjects As New List(Of Object)
            ' The folder items are copied into a list first, so deleting items does not change the
            ' collection being walked.
            For Each snapshotObject As Object In inbox.Items
                journalObjects.Add(snapshotObject)
            Next
            For Each journalObject As Object In journalObjects
                j += 1
                Me.currentJournalItem = CType(journalObject, JournalItem)
                ' Matching is by CreationTime through equalItem, so currentJournalItem is set on
                ' the line above, and any open inspector is closed with discard before the item is
                ' deleted.
                If listOfItems.Exists(AddressOf Me.equalItem) Then
                    If Me.commonTools.isInspectorOpened(Me.currentJournalItem.GetInspector) Then
                        Me.currentJournalItem.GetInspector.Close(OlInspectorClose.olDiscard)
                    End If
                    Me.jalralorManager.deleteCompleteItem(journalObject, "JALRALORDelJournal" & j.ToString)
                End If
            Next

            ' Rebuilt after the deletions, the list holds new journal items that are still
            ' present, such as ones open in an inspector but never saved. Their inspectors are
            ' then closed with discard, walking the Inspectors collection from Count down to 1 so
            ' that closing one does not shift the indexes still to be visited.
            listOfItems = Me.getListOfNewJournalItem()

            ' --- Fermeture des items dans le workspace

            For inspectorIndex As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                Dim ins As Inspector = My.Component.ApplicationManager.Application.Inspectors(inspectorIndex)
                If TypeOf ins.CurrentItem Is JournalItem Then
                    Me.currentJournalItem = CType(ins.CurrentItem, JournalItem)
                    If listOfItems.Exists(AddressOf Me.equalItem) Then
                        ins.Close(OlInspectorClose.olDiscard)
                    End If
                End If
            Next

            'Restauration par suppression des élément créés
            'Email inclus dans la pb
            Dim query As String = "[Subject] = '" & My.Component.Resources.AuResources.GetStringValue("subject_task") & "'"
            ' Items in the default Drafts folder whose subject equals subject_task are deleted
            ' as well. Each gets a numbered tag, such as JALRALORMail4132 for the second one.
            Dim filteredItems As Items = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderDrafts) _
                                             .Items.Restrict(query)
            ' Walks the restricted Drafts items from the last to the first, so deleting one does
            ' not shift the items still to be visited. The counter gives the first deleted item
            ' the tag JALRALORMail4131.
            Dim i As Integer = 0
            For mailIndex As Integer = filteredItems.Count To 1 Step -1
                Dim mail As Object = filteredItems.Item(mailIndex)
                i += 1
                Me.jalralorManager.deleteCompleteItem(mail, "JALRALORMail413" & i.ToString)
            Next

            ' Any open inspector showing the JALRALOR-tagged task is closed with discard before
            ' the task is deleted by its EntryID.
            item = CType(Me.commonTools.getObjectTaggedFromInspector("JALRALOR", OlItemType.olTaskItem), TaskItem)
            If item IsNot Nothing Then
                item.Close(OlInspectorClose.olDiscard)
            End If
            ' The task is looked up by the EntryID saved in InitComplete, using the StoreID of the
            ' default Drafts folder.
            item = CType(commonTools.getItemFromId(entryId, My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderDrafts).StoreID), TaskItem)
            jalralorManager.deleteCompleteItem(item, "JALRALORTask413")

            'Tâche - Etape 1
            Dim tasks As MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderTasks)
            Dim j1 As Integer = 0
            Dim taskItems As New List(Of TaskItem)
            ' Tasks are copied into a list before deletion, as with the journal items. The subject
            ' test lowercases both sides, so any task titled subject_task is removed whatever its
            ' casing. j1 counts every task, so tags follow folder position.
            For Each snapshotTask As TaskItem In tasks.Items
                taskItems.Add(snapshotTask)
            Next
            For Each i1 As TaskItem In taskItems
                j1 += 1
                If i1.Subject.ToLower = My.Component.Resources.AuResources.GetStringValue("subject_task").ToLower Then
                    Me.jalralorManager.deleteCompleteItem(i1, "JALRALORDelTask" & j1.ToString)
                End If
            Next

            'Suppression des dossiers créés
            Me.jalralorManager.deleteJalralorExerciceFolders(OlDefaultFolders.olFolderTasks)

            ' Restores the values saved in PreInit, then runs the final tasks with the same Paths.
            ' A non-Ok state is returned instead of the base TestComplete result.
            My.Component.TestComplete.RestoreRegistryValues(Me.userParams)
            state = My.Component.TestComplete.FinalTasks(Me.Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim wAEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                                        Me.GetType.ToString, ex)
            wAEx.ErrorNumber = enuExceptionNumber.AU7x8413_TestComplete_Error
            Trace.TraceError("Error : " & wAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wAEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#Region " Tools "

    ' --- Retourne une liste comportant les items créés depuis le début de l'AU
    Private Function getListOfNewJournalItem() As List(Of JournalItem)
        Dim listOfItems As New List(Of JournalItem)
        Dim JournalFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "getListOfNewJournalItem")

        Try

            ' Open inspectors are scanned first so that new entries not yet saved to the Journal
            ' folder are also counted.
            For Each openedInspector As Inspector In My.Component.ApplicationManager.Application.Inspectors
                If TypeOf openedInspector.CurrentItem Is JournalItem Then
                    If CType(openedInspector.CurrentItem, JournalItem).CreationTime > Me.dDateInit Then
                        listOfItems.Add(CType(openedInspector.CurrentItem, JournalItem))
                    End If
                End If
            Next

            ' Saved items in the default Journal folder are then added. An item already taken from
            ' an inspector is skipped, matched by CreationTime through equalItem and
            ' currentJournalItem.
            JournalFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderJournal)
            For Each item As Object In JournalFolder.Items
                Me.currentJournalItem = CType(item, JournalItem)
                ' Because the duplicate test compares CreationTime alone, two distinct items with
                ' the same creation time count as one.
                If listOfItems.Exists(AddressOf Me.equalItem) = False AndAlso item.CreationTime > Me.dDateInit Then
                    listOfItems.Add(CType(item, JournalItem))
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewJournalItem")
            Throw
        Catch ex As System.Exception
            Dim wAEx As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewJournalItem de la classe : " & _
                                                        Me.GetType.ToString, ex)
            wAEx.ErrorNumber = enuExceptionNumber.AU7x8413_getListOfNewJournalItem_Error
            Trace.TraceError("Error : " & wAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewJournalItem")
            Throw wAEx
        Finally
            ' Runs on every exit, so the method never keeps a reference to the Journal folder.
            JournalFolder = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewJournalItem")
        Return listOfItems
    End Function

    ''' <summary>
    ''' Used with List.Find in Test to pick the first new item that already has an open inspector.
    ''' </summary>
    Private Function inspectorOpenened(ByVal item As JournalItem) As Boolean
        If Me.commonTools.isInspectorOpened(item.GetInspector) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Compares only CreationTime with currentJournalItem, which the caller must set first. Callers
    ''' include Exists in getListOfNewJournalItem and TestComplete.
    ''' </summary>
    Private Function equalItem(ByVal item As JournalItem) As Boolean
        If item.CreationTime = Me.currentJournalItem.CreationTime Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' All three conditions must hold. Type must equal "Task" exactly, and the subject is compared
    ''' with &lt;&gt;, unlike the lowercased comparison in TestComplete.
    ''' </summary>
    Private Function findJournalItem(ByVal item As JournalItem) As Boolean
        If item.Attachments.Count = 0 Then
            ' --- Wrong item
            Return False
        ElseIf item.Type <> "Task" Then
            ' --- Wrong item
            Return False
        ElseIf item.Subject <> My.Component.Resources.AuResources.GetStringValue("subject_task") Then
            ' --- Wrong item
            Return False
        End If
        Return True
    End Function

#End Region

    ''' <summary>
    ''' Only the first member has an explicit value; each later one is one more than the member
    ''' before it. Init_Error is 74542053, and getListOfNewJournalItem_Error is 74542058.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x8413_PreInit_Error = 74542052
        AU7x8413_Init_Error
        AU7x8413_InitComplete_Error
        AU7x8413_PreTest_Error
        AU7x8413_Test_Error
        AU7x8413_TestComplete_Error
        AU7x8413_getListOfNewJournalItem_Error
    End Enum

End Class
