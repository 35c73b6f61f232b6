' Grades an Outlook exercise in which the user must create a task with a set subject, a start date
' one day ahead, a due date three days ahead and high importance. The base class's lifecycle
' methods run in order: PreInit checks the environment, saves the user's settings and opens the
' Tasks folder, and InitComplete records the time that separates the user's new tasks from older
' ones. Test then scores 100 or 0, and TestComplete deletes or discards the new tasks and restores
' the settings. getListOfNewTask gathers new tasks from open inspectors and the Tasks folder. It
' and its callers share the currentTask field with the equalItem predicate.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports MsOffice = Microsoft.Office.Interop
Friend Class AU7x8117
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Settings are captured by SaveRegistryValues and SaveParamUser in PreInit and put back by
    ''' RestoreRegistryValues and RestoreParamUser in TestComplete, so the same instance must live
    ''' from one phase to the other.
    ''' </summary>
    Private userParameters As New UserParameters()
    ''' <summary>
    ''' Used only in TestComplete, to delete each new task.
    ''' </summary>
    Private jalralorManager As New JalralorFolderManager()
    ''' <summary>
    ''' Shared helper for the inspector-open checks and for showing folders in the explorer.
    ''' </summary>
    Private commonHelper As New Tools.Common()
    Private dialogBox As New DialogBox()
    ''' <summary>
    ''' Set in InitComplete, and only tasks whose CreationTime is later than this count as created
    ''' by the user. Until InitComplete runs it holds the default Date, so every task would pass.
    ''' </summary>
    Private dateInit As Date
    ''' <summary>
    ''' Comparison target for equalItem. Callers assign it just before List.Exists, because the
    ''' one-argument predicate has no other way to receive it.
    ''' </summary>
    Private currentTask As MsOffice.Outlook.TaskItem = Nothing
    ''' <summary>
    ''' Last result of getListOfNewTask, which Test and TestComplete rebuild before they use it.
    ''' </summary>
    Private listTask As New List(Of MsOffice.Outlook.TaskItem)()

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    Protected Shadows Property Paths() As Component.Paths
        Get
            Return MyBase.Paths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#Region "AU Public Methods"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Each check returns a ReadyState, and the first one that is not Ok goes straight back
            ' to the caller, so later steps such as saving settings or opening the explorer do not
            ' run.
            Dim ret As AssignedUnit.ReadyState = My.Component.PreInit.initAU(MyBase.Resources)
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            ret = My.Component.PreInit.IsValidApplication()
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            ret = My.Component.PreInit.IsDialogBoxClosed()
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            ' Registry values are saved before CommonTasks and the account check, while user
            ' parameters are saved only after both have returned Ok.
            My.Component.PreInit.SaveRegistryValues(Me.userParameters)

            ret = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            ret = My.Component.PreInit.isCorrectAccount()
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If
            My.Component.PreInit.SaveParamUser(Me.userParameters)


            ' Opens the default Tasks folder in a maximized explorer.
            commonHelper.displayExplorer(MsOffice.Outlook.OlDefaultFolders.olFolderTasks, MsOffice.Outlook.OlWindowState.olMaximized)

            ret = My.Component.PreInit.FinalTasks()
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ret
            End If
        Catch ex As WindowsApplicationException
            ' Exceptions already of the program's own type pass up unchanged. Any other exception
            ' is wrapped below with this phase's error number and logged, and each phase method
            ' repeats this pattern.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU7x8117_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base class's PreInit gives the final state only when every step above returned Ok.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Dim ret As AssignedUnit.ReadyState = My.Component.Init.CommonTasks
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return ret
            End If

            Dim folderInfo As New Client.Plugin.Base.Component.FolderInfos()
            folderInfo.SourceFolder = Paths.SourceFilePath
            folderInfo.DestinationFolder = Paths.Workingfolder
            ' Redisplays whatever folder the active explorer currently shows.
            Me.commonHelper.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)

            ' The ReadyState from FinalTasks is not checked, so Init reaches the base call
            ' whatever it returns.
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU7x8117_Init_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim ret As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ret
            End If

            ' The baseline is taken only after CommonTasks succeeds, and any task created from now
            ' on is a candidate in getListOfNewTask.
            Me.dateInit = Now
            For Each openInspector In My.Component.ApplicationManager.Application.Inspectors
                If TypeOf (openInspector.CurrentItem) Is MsOffice.Outlook.TaskItem AndAlso commonHelper.isInspectorOpened(CType(openInspector, MsOffice.Outlook.Inspector)) Then
                    ' Tags each task already open in an inspector with a JALRALOR user
                    ' property, so the inspector pass in getListOfNewTask skips it because its
                    ' UserProperties.Count is not zero.
                    CType(openInspector.CurrentItem, MsOffice.Outlook.TaskItem).UserProperties.Add("JALRALOR", MsOffice.Outlook.OlUserPropertyType.olText, System.Reflection.Missing.Value, System.Reflection.Missing.Value)
                End If
            Next

            ret = My.Component.InitComplete.FinalTasks(True)
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ret
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU7x8117_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            Dim ret As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

            ret = My.Component.PreTest.hasExplorer()
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If
            My.Component.ApplicationManager.Activate(False)

            ret = My.Component.PreTest.FinalTasks()
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU7x8117_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim resultTask As MsOffice.Outlook.TaskItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A fresh Result is assigned first, so the caller receives a Score and Message on every
        ' normal return.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            Me.listTask = getListOfNewTask()
            ' With no new task the score is 0 with the Html_Response_SRF message. The state is
            ' still Ok, since a wrong answer is reported through the Result and not through the
            ' ReadyState.
            If Me.listTask.Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Brings forward the first new task whose inspector is open, whether or not that task
            ' meets the grading rule.
            resultTask = Me.listTask.Find(AddressOf inspectorOpenened)
            If Not resultTask Is Nothing Then
                CType(resultTask, MsOffice.Outlook._TaskItem).GetInspector.Activate()
            End If

            ' Takes the first new task meeting every condition in findTask. When several match,
            ' only the first in list order is used, and inspector tasks come before folder tasks
            ' in that order.
            resultTask = Me.listTask.Find(AddressOf findTask)

            If resultTask Is Nothing Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' If the matching task is open, its inspector is activated so it ends up in front
            ' after grading.
            If commonHelper.isInspectorOpened(CType(resultTask, MsOffice.Outlook._TaskItem).GetInspector) Then
                CType(resultTask, MsOffice.Outlook._TaskItem).GetInspector.Activate()
            End If
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU7x8117_Test_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim tasksFolder As MsOffice.Outlook.MAPIFolder = Nothing
        Try
            Dim ret As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks fails, registry settings are restored before returning, except
                ' when the state asks to show a dialog and wait for manual action. In that case
                ' nothing is restored yet.
                If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(Me.userParameters)
                End If
                Return ret
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            tasksFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOffice.Outlook.OlDefaultFolders.olFolderTasks)
            Me.listTask = getListOfNewTask()
            Dim nombre As Integer = 0
            Dim folderItems As MsOffice.Outlook.Items = tasksFolder.Items
            ' Walks from the last item to the first because deleteCompleteItem removes items,
            ' which would shift the indexes of items not yet visited. With 5 items where items 5
            ' and 3 are new, deleting item 5 leaves items 1 to 4 at their indexes for the later
            ' steps.
            For i As Integer = folderItems.Count To 1 Step -1
                ' nombre counts every item visited, not only deleted ones, so each deletion gets a
                ' distinct name, such as JALRALORDelTask1 for the last item.
                nombre = nombre + 1
                ' Stored in currentTask so that equalItem can compare it with the list by
                ' CreationTime.
                Me.currentTask = CType(folderItems.Item(i), MsOffice.Outlook.TaskItem)
                If Me.listTask.Exists(AddressOf equalItem) Then
                    ' An open inspector is closed without saving before its item is deleted.
                    If commonHelper.isInspectorOpened(Me.currentTask.GetInspector) Then
                        Me.currentTask.GetInspector.Close(MsOffice.Outlook.OlInspectorClose.olDiscard)
                    End If
                    Me.jalralorManager.deleteCompleteItem(Me.currentTask, "JALRALORDelTask" + nombre.ToString())
                End If
            Next

            ' Rebuilt after the deletions, so that tasks still held in open inspectors are matched
            ' against what remains.
            Me.listTask = getListOfNewTask()
            ' Counts down because closing an inspector removes it from the Inspectors collection.
            For inspectorIndex As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                Dim openInspector As Object = My.Component.ApplicationManager.Application.Inspectors(inspectorIndex)
                If TypeOf (openInspector.CurrentItem) Is MsOffice.Outlook.TaskItem Then
                    Me.currentTask = CType(openInspector.CurrentItem, MsOffice.Outlook.TaskItem)
                    If Me.listTask.Exists(AddressOf equalItem) Then
                        ' Closed with olDiscard, so unsaved changes to the task are dropped.
                        openInspector.Close(MsOffice.Outlook.OlInspectorClose.olDiscard)
                    End If
                End If
            Next

            ' Settings are restored only after the new tasks have been removed.
            My.Component.TestComplete.RestoreRegistryValues(Me.userParameters)

            ret = My.Component.TestComplete.FinalTasks(Me.Paths)
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return ret
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU7x8117_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        Finally
            tasksFolder = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

    ''' <summary>
    ''' Collects the tasks created after dateInit. It first takes tasks shown in open inspectors
    ''' that carry no user properties, then tasks in the default Tasks folder not already collected.
    ''' Items are matched by CreationTime, so a folder task that is also open in an inspector
    ''' appears once. Errors are wrapped with this method's own error number, as in the phase
    ''' methods.
    ''' </summary>
    Private Function getListOfNewTask() As List(Of MsOffice.Outlook.TaskItem)
        Dim known As New List(Of MsOffice.Outlook.TaskItem)
        Dim inspectedTask As MsOffice.Outlook.TaskItem = Nothing
        Dim tasksFolder As MsOffice.Outlook.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "getListOfNewTask")

        Try
            For Each openInspector As MsOffice.Outlook.Inspector In My.Component.ApplicationManager.Application.Inspectors
                If TypeOf (openInspector.CurrentItem) Is MsOffice.Outlook.TaskItem AndAlso commonHelper.isInspectorOpened(openInspector) Then
                    inspectedTask = CType(openInspector.CurrentItem, MsOffice.Outlook.TaskItem)
                    ' Tasks tagged JALRALOR in InitComplete have a user property and are skipped
                    ' here. The folder pass below tests only the creation time.
                    If inspectedTask.CreationTime > Me.dateInit And inspectedTask.UserProperties.Count = 0 Then
                        known.Add(CType(openInspector.CurrentItem, MsOffice.Outlook.TaskItem))
                    End If
                End If
            Next

            tasksFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOffice.Outlook.OlDefaultFolders.olFolderTasks)
            For Each folderTask As MsOffice.Outlook.TaskItem In tasksFolder.Items
                ' currentTask is set for equalItem, which compares it with each task already
                ' collected.
                Me.currentTask = folderTask
                If Not known.Exists(AddressOf equalItem) Then
                    If folderTask.CreationTime > Me.dateInit Then
                        known.Add(folderTask)
                    End If
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewTask")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewTask de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU7x8117_getListOfNewTask_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewTask")
            Throw wae
        Finally
            tasksFolder = Nothing
            inspectedTask = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewTask")
        Return known
    End Function

    ''' <summary>
    ''' Predicate for List.Exists that returns True when the item's CreationTime equals that of
    ''' currentTask, which the caller must set first. Two distinct tasks created at the same instant
    ''' count as one.
    ''' </summary>
    Private Function equalItem(ByVal item As MsOffice.Outlook.TaskItem) As Boolean
        If item.CreationTime = Me.currentTask.CreationTime Then
            Return True
        Else : Return False
        End If
    End Function

    ''' <summary>
    ''' Predicate for List.Find that returns True when the helper reports the task's inspector as
    ''' open.
    ''' </summary>
    Private Function inspectorOpenened(item As MsOffice.Outlook.TaskItem) As Boolean
        If commonHelper.isInspectorOpened(item.GetInspector) Then
            Return True
        Else : Return False
        End If
    End Function

    ''' <summary>
    ''' Predicate for List.Find that holds the grading rule. A Nothing subject returns False before
    ''' ToLower could fail on it.
    ''' </summary>
    Private Function findTask(item As MsOffice.Outlook.TaskItem) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "findTask")
        If item.Subject Is Nothing Then
            TraceHelp.FinTrace(Me.GetType.ToString, "findTask")
            Return False
        End If

        ' The subject is compared without regard to case against the subject_task resource. The
        ' dates must equal midnight values exactly: run on a Monday, StartDate must be Tuesday and
        ' DueDate Thursday, so a date carrying a time of day fails. The conditions are joined with
        ' And, not AndAlso, so all of them are evaluated.
        If ((item.Subject.ToLower() = My.Component.Resources.AuResources.GetStringValue("subject_task").ToLower()) And (item.StartDate = Today.AddDays(1)) And (item.DueDate = Today.AddDays(3)) And (item.Importance = MsOffice.Outlook.OlImportance.olImportanceHigh)) Then
            TraceHelp.FinTrace(Me.GetType.ToString, "findTask")
            Return True
        Else
            TraceHelp.FinTrace(Me.GetType.ToString, "findTask")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Error numbers set on the wrapped exception in the catch block of each method, one value per
    ''' method.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x8117_PreInit_Error = 74541778
        AU7x8117_Init_Error = 74541779
        AU7x8117_InitComplete_Error = 74541780
        AU7x8117_PreTest_Error = 74541781
        AU7x8117_Test_Error = 74541782
        AU7x8117_TestComplete_Error = 74541783
        AU7x8117_getListOfNewTask_Error = 74541777

    End Enum

End Class
