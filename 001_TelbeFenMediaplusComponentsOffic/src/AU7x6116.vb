' Grades a task-creation exercise through the host's assigned-unit lifecycle of PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, each running the matching My.Component phase
' helpers and stopping at the first ReadyState that is not Ok. InitComplete stamps dateInit, and
' getListOfNewTask then treats tasks created after that stamp, taken from open task windows and
' the default Tasks folder, as the user's new tasks. Test scores 100 when one of those tasks has
' the expected subject, start date, due date and high importance, and 0 otherwise. TestComplete
' closes and deletes the new tasks and restores the user and registry values saved in PreInit. The
' private predicates compare against the shared currentTask field, so it must be set before each
' List Exists or Find call that uses them.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports System.Diagnostics
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook

#Region "Implémentation classe AssignedUnit"
Class AU7x6116
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that each phase builds when it wraps an
    ''' unexpected exception, one value per phase plus one for getListOfNewTask, so a logged error
    ''' identifies where it came from.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x6116_PreInit_Error = 42506558
        AU7x6116_Init_Error = 42506559
        AU7x6116_InitComplete_Error = 42506560
        AU7x6116_PreTest_Error = 42506561
        AU7x6116_Test_Error = 42506562
        AU7x6116_TestComplete_Error = 42506563
        AU7x6116_getListOfNewTask_Error = 42506564
    End Enum

#End Region

#Region " Déclaration des constructeurs de la classe AssignedUnit "

#End Region


#Region " Propriétés "

    ''' <summary>
    ''' Filled by PreInit through SaveRegistryValues and SaveParamUser, and read back by
    ''' TestComplete through RestoreParamUser and RestoreRegistryValues, so the same instance must
    ''' live across the whole lifecycle.
    ''' </summary>
    Private userParams As New Tools.UserParameters
    ''' <summary>
    ''' Performs the actual deletion of each new task in TestComplete.
    ''' </summary>
    Private jalralorManager As New Tools.JalralorFolderManager
    Private commonTools As New Tools.Common
    Private dialogBoxTool As New Tools.DialogBox
    ''' <summary>
    ''' Baseline for "new" tasks, set only in InitComplete; until then it holds Date.MinValue, so
    ''' every task with a later creation time would count as new.
    ''' </summary>
    Private dateInit As Date
    ''' <summary>
    ''' Comparand read by equalItem; it is overwritten by getListOfNewTask and by the TestComplete
    ''' loops, so its value is only meaningful right after the line that assigns it.
    ''' </summary>
    Private currentTask As TaskItem = Nothing
    ''' <summary>
    ''' Rebuilt from getListOfNewTask each time Test or TestComplete needs it, never updated
    ''' incrementally.
    ''' </summary>
    Private listTask As New List(Of TaskItem)
#End Region

#Region " Méthodes "

#Region "Exemples de propriétés/méthodes spécifiques au livret "

#End Region

#End Region

#Region " Traitements attachés aux différents états de l'activité "


    ''' <summary>
    ''' Retourne le Guid associé au livret/unité logiciel
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Reuses the base storage and only narrows its type; DirectCast throws InvalidCastException if
    ''' the base holds another Paths type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(MyBase.Paths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

    ''' <summary>
    ''' Traitements de pré-initialisation de l'activité 
    ''' </summary>
    ''' <returns>ReadyState : Etat de prêt. CONTINUE ou CANCEL</returns>
    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim _result As Plugin.Base.AssignedUnit.ReadyState
            ' The checks run in a fixed order and the first result that is not Ok is returned
            ' unchanged, so later checks, saves and the explorer display are skipped.
            _result = My.Component.PreInit.initAU(Resources)
            If _result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return _result
            End If
            _result = My.Component.PreInit.IsValidApplication
            If _result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return _result
            End If
            _result = My.Component.PreInit.IsDialogBoxClosed
            If _result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return _result
            End If
            ' Registry values are saved before CommonTasks so TestComplete can put them back even
            ' when a later PreInit step cancels.
            My.Component.PreInit.SaveRegistryValues(userParams)
            _result = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If _result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return _result
            End If
            _result = My.Component.PreInit.isCorrectAccount
            If _result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return _result
            End If
            ' User parameters are saved only after the account check passes; TestComplete restores
            ' them with RestoreParamUser.
            My.Component.PreInit.SaveParamUser(userParams)
            ' Brings up the default Tasks folder maximized, where the user is expected to create
            ' the task.
            commonTools.displayExplorer(OlDefaultFolders.olFolderTasks, OlWindowState.olMaximized)
            _result = My.Component.PreInit.FinalTasks
            If _result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return _result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim Wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            Wae.ErrorNumber = enuExceptionNumber.AU7x6116_PreInit_Error
            Trace.TraceError("Error : " & Wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw Wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step returned Ok; the base class then supplies the final state.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Traitements d'initialisation de l'activité : 
    ''' - affichage du dossier courant
    ''' </summary>
    ''' <returns>ReadyState : Etat de prêt. CONTINUE ou CANCEL</returns>
    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState
        Dim folder As MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim sourceFiles As Plugin.Base.Component.FileInfos
        Dim targetFiles As Plugin.Base.Component.FolderInfos
        Dim folders As Plugin.Base.Component.FolderInfos
        Try
            Dim _result As Plugin.Base.AssignedUnit.ReadyState
            ' On a result that is not Ok the phase ends before the current folder is displayed or
            ' FinalTasks runs.
            _result = My.Component.Init.CommonTasks()
            If _result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return _result
            End If
            folders = New Plugin.Base.Component.FolderInfos
            folders.SourceFolder = Paths.SourceFilePath
            folders.DestinationFolder = Paths.Workingfolder

            ' Redisplays whatever folder the active explorer is showing; it assumes an active
            ' explorer exists.
            commonTools.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            _result = My.Component.Init.FinalTasks
            If _result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return _result
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim Wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Wae.ErrorNumber = enuExceptionNumber.AU7x6116_Init_Error
            Trace.TraceError("Error : " & Wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw Wae
        Finally
            folders = Nothing
            sourceFiles = Nothing
            targetFiles = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The folder information built above is not passed on; the result comes from the base
        ' Init.
        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim _result As Plugin.Base.AssignedUnit.ReadyState
            _result = My.Component.InitComplete.CommonTasks()
            If _result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return _result
            End If
            ' Tasks whose creation time is not strictly after this instant are ignored later: with
            ' dateInit at 10:00:00, a task created at 10:05 counts and one created exactly at
            ' 10:00:00 does not.
            dateInit = Now()

            ' Task windows already open at this point get a "JALRALOR" user property.
            ' getListOfNewTask then skips them, because it requires UserProperties.Count = 0
            ' for inspector items.
            For Each currentInspector As Object In My.Component.ApplicationManager.Application.Inspectors
                If TypeOf (currentInspector.CurrentItem) Is TaskItem AndAlso _
                    commonTools.isInspectorOpened(currentInspector) Then _
                    DirectCast(currentInspector.CurrentItem, TaskItem).UserProperties.Add("JALRALOR", OlUserPropertyType.olText)
            Next
            _result = My.Component.InitComplete.FinalTasks
            If _result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return _result
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim Wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Wae.ErrorNumber = enuExceptionNumber.AU7x6116_InitComplete_Error
            Trace.TraceError("Error : " & Wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw Wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Traitements de pré-test de l'activité à l'ouverture du livret : 
    ''' </summary>
    ''' <returns>ReadyState : Etat de prêt. CONTINUE ou CANCEL</returns>
    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState
        Dim folder As MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim _result As Plugin.Base.AssignedUnit.ReadyState

            ' Insertions des traitements communs à tous les components du même type
            _result = My.Component.PreTest.CommonTasks()
            If _result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return _result
            End If

            ' Cancels the test phase when hasExplorer does not return Ok.
            _result = My.Component.PreTest.hasExplorer
            If _result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return _result
            End If
            My.Component.ApplicationManager.Activate(False)
            _result = My.Component.PreTest.FinalTasks
            If _result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim Wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            Wae.ErrorNumber = enuExceptionNumber.AU7x6116_PreTest_Error
            Trace.TraceError("Error : " & Wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw Wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Vérifie que la tâche attendue a été créée
    ''' </summary>
    ''' <returns>ReadyState : Etat de prêt. CONTINUE ou CANCEL</returns>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState
        Dim item As TaskItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A fresh Result is assigned before anything else, so the caller's ByRef argument is
        ' always replaced, even when an exception follows.
        result = New Interfaces.AssignedUnit.Result
        Try
            listTask = getListOfNewTask()
            ' No task created since InitComplete: score 0 with the first failure message, and
            ' still an Ok ReadyState, because the score carries the outcome.
            If listTask.Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Find returns the first new task that has an open window, and that window is brought
            ' to the front before grading.
            item = listTask.Find(AddressOf inspectorOpenened)
            If Not item Is Nothing Then DirectCast(item.GetInspector, Inspector).Activate()

            ' Grading stops at the first new task that findTask accepts; if none matches, the
            ' second failure message is used.
            item = listTask.Find(AddressOf findTask)
            If item Is Nothing Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Only tasks with an open window are activated here; a matching task that is only
                ' saved in the folder is graded without showing it.
                If commonTools.isInspectorOpened(item.GetInspector) Then DirectCast(item.GetInspector, Inspector).Activate()
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim Wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            Wae.ErrorNumber = enuExceptionNumber.AU7x6116_Test_Error
            Trace.TraceError("Error : " & Wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw Wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' Test returns Ok whenever it does not throw; pass or fail is reported only through
        ' result.Score and result.Message.
        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Traitements de post-test de l'activité : suppression des tâches créées et restauration des paramètres
    ''' </summary>
    ''' <returns>ReadyState : Etat de prêt. CONTINUE ou CANCEL</returns>
    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState
        Dim folder As MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim _result As Plugin.Base.AssignedUnit.ReadyState
            _result = My.Component.TestComplete.CommonTasks()
            If _result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks fails, registry values are restored unless the state asks to
                ' wait for a manual action, and the phase returns before any task cleanup.
                If _result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParams)
                End If
                Return _result
            End If
            My.Component.TestComplete.RestoreParamUser(userParams)

            ' Cleanup covers only the default Tasks folder, the same folder getListOfNewTask
            ' scans.
            folder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderTasks)

            listTask = getListOfNewTask()
            Dim taskIndex As Integer = 0
            ' The folder items are copied first so the deletions below do not alter the collection
            ' being enumerated.
            Dim folderItems As New List(Of Object)
            For Each folderItem As Object In folder.Items
                folderItems.Add(folderItem)
            Next
            For Each item As Object In folderItems
                ' taskIndex is the 1-based position in the snapshot, counted for every item and
                ' not only for deleted ones, and it makes up the name passed to
                ' deleteCompleteItem, for example "JALRALORDelTask3" for the third item.
                taskIndex += 1
                ' Every folder item is cast to TaskItem; an item of another type throws and is
                ' wrapped as TestComplete_Error.
                currentTask = DirectCast(item, TaskItem)
                If listTask.Exists(AddressOf equalItem) Then
                    ' An open window on the task is closed with changes discarded before the item
                    ' is deleted.
                    If commonTools.isInspectorOpened(currentTask.GetInspector) Then DirectCast(currentTask.GetInspector, Inspector).Close(OlInspectorClose.olDiscard)
                    jalralorManager.deleteCompleteItem(currentTask, "JALRALORDelTask" & taskIndex.ToString)
                End If
            Next
            ' The list is rebuilt after the deletions so the next pass only sees new tasks still
            ' shown in open windows, which are closed without saving; the open windows are copied
            ' first because closing one changes the Inspectors collection.
            listTask = getListOfNewTask()
            Dim openInspectors As New List(Of Object)
            For Each openInspector As Object In My.Component.ApplicationManager.Application.Inspectors
                openInspectors.Add(openInspector)
            Next
            For Each currentInspector As Object In openInspectors
                If TypeOf (currentInspector.CurrentItem) Is TaskItem Then
                    currentTask = DirectCast(currentInspector.CurrentItem, TaskItem)
                    If listTask.Exists(AddressOf equalItem) Then currentInspector.Close(OlInspectorClose.olDiscard)
                End If
            Next

            ' Registry values are restored after the task cleanup, and FinalTasks runs last.
            My.Component.TestComplete.RestoreRegistryValues(userParams)
            My.Component.TestComplete.FinalTasks(Paths)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim Wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            Wae.ErrorNumber = enuExceptionNumber.AU7x6116_TestComplete_Error
            Trace.TraceError("Error : " & Wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw Wae
        Finally
            folder = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function


    ''' <summary>
    ''' Collects tasks created after dateInit: first those in open task windows that carry no user
    ''' property, then tasks in the default Tasks folder that are not already listed. Two tasks are
    ''' treated as the same when their creation times are equal, and currentTask is left set to the
    ''' last folder item scanned.
    ''' </summary>
    Private Function getListOfNewTask() As List(Of TaskItem)
        Dim listOfExistingItem As New List(Of TaskItem)
        Dim item As TaskItem = Nothing
        Dim folder As MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "getListOfNewTask")
        Try
            ' Only windows whose item is a TaskItem and that commonTools reports as opened are
            ' considered.
            For Each currentInspector As Inspector In My.Component.ApplicationManager.Application.Inspectors
                If TypeOf (currentInspector.CurrentItem) Is TaskItem AndAlso commonTools.isInspectorOpened(currentInspector) Then
                    item = DirectCast(currentInspector.CurrentItem, TaskItem)
                    ' The UserProperties.Count = 0 rule is what excludes the windows tagged in
                    ' InitComplete; it applies only to window items, not to folder items.
                    If item.CreationTime > dateInit And item.UserProperties.Count = 0 Then
                        listOfExistingItem.Add(currentInspector.CurrentItem)
                    End If
                End If
            Next
            folder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderTasks)
            ' The loop variable is typed TaskItem, so a non-task item in the Tasks folder throws
            ' and is wrapped as getListOfNewTask_Error.
            For Each itemTask As TaskItem In folder.Items
                currentTask = itemTask
                ' currentTask is set just before Exists because equalItem reads it; this skips a
                ' folder task already taken from an open window with the same creation time.
                If Not listOfExistingItem.Exists(AddressOf equalItem) AndAlso itemTask.CreationTime > dateInit Then
                    listOfExistingItem.Add(itemTask)
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewTask")
            Throw
        Catch ex As Exception
            Dim Wae As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewTask de la classe : " & Me.GetType.ToString, ex)
            Wae.ErrorNumber = enuExceptionNumber.AU7x6116_getListOfNewTask_Error
            Trace.TraceError("Error : " & Wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewTask")
            Throw Wae
        Finally
            folder = Nothing
            item = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewTask")
        ' An empty list is returned when nothing is newer than dateInit.
        Return listOfExistingItem
    End Function


    ''' <summary>
    ''' Predicate for List.Exists and Find: true when the item's CreationTime equals that of
    ''' currentTask, so the caller must assign currentTask first.
    ''' </summary>
    Private Function equalItem(ByVal item As TaskItem) As Boolean
        If item.CreationTime = currentTask.CreationTime Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Predicate for List.Find in Test, true when commonTools reports the item's window as opened.
    ''' </summary>
    Private Function inspectorOpenened(ByVal item As TaskItem) As Boolean
        If commonTools.isInspectorOpened(item.GetInspector) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Accepts a task only when the subject matches the resource "subject_task" ignoring case, the
    ''' start date is tomorrow, the due date is three days from today, and importance is high.
    ''' </summary>
    Private Function findTask(ByVal item As TaskItem) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "findTask")
        ' A task without a subject is rejected here, before ToLower would be called on Nothing.
        If item.Subject Is Nothing Then
            TraceHelp.FinTrace(Me.GetType.ToString, "findTask")
            Return False
        End If
        ' Dates are compared for exact equality with Today-based values, which have no time part:
        ' on a run made on the 10th, StartDate must be the 11th and DueDate the 13th. The operator
        ' is And, not AndAlso, so all four conditions are evaluated.
        If item.Subject.ToLower = My.Component.Resources.AuResources.GetStringValue("subject_task").ToLower And _
                item.StartDate = Today.AddDays(1) And _
                item.DueDate = Today.AddDays(3) And _
                item.Importance = OlImportance.olImportanceHigh Then
            TraceHelp.FinTrace(Me.GetType.ToString, "findTask")
            Return True
        End If
        TraceHelp.FinTrace(Me.GetType.ToString, "findTask")
        Return False
    End Function


End Class
#End Region
