' Checks inside Outlook whether a user has created a note with a non-blank subject while the Notes
' folder is shown, scoring 0 or 100. The phases PreInit, Init, InitComplete, PreTest, Test and
' TestComplete run in that order; each hands shared work to My.Component helpers, returns the
' first non-Ok ReadyState it gets and otherwise finishes with the base method. InitComplete clears
' earlier tagged tasks and notes, creates a task tagged JALRALOR, stores its EntryID and stamps
' dateInit; Test and TestComplete then treat notes created after dateInit as the user's.
' userParams carries saved registry and user settings from PreInit to TestComplete, and
' currentNote is the comparison target shared with the equalItem predicate. Any exception that is
' not already a WindowsApplicationException is wrapped with the phase's number from
' enuExceptionNumber, logged and rethrown.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Friend Class AU7x8118
    Inherits AssignedUnitModel

#Region "Properties"

    ''' <summary>
    ''' One instance lives for the whole run: PreInit fills it through SaveRegistryValues and
    ''' SaveParamUser, and TestComplete hands the same object back to RestoreParamUser and
    ''' RestoreRegistryValues.
    ''' </summary>
    Dim userParams As Tools.UserParameters = New Tools.UserParameters
    Dim jalralorManager As JalralorFolderManager = New JalralorFolderManager
    Dim commonTools As Tools.Common = New Tools.Common
    Dim dialogBoxTool As Tools.DialogBox = New Tools.DialogBox
    ''' <summary>
    ''' Set in InitComplete after cleanup; a note counts as new only when its CreationTime is
    ''' strictly later. Before InitComplete runs it holds the default Date value, so every note
    ''' would pass that test.
    ''' </summary>
    Dim dateInit As Date
    ''' <summary>
    ''' Comparison target for equalItem, which List.Exists can only call with one argument; each
    ''' caller assigns this field before calling Exists(AddressOf equalItem).
    ''' </summary>
    Dim currentNote As NoteItem = Nothing
    ''' <summary>
    ''' Replaced by getListOfNewNote in both Test and TestComplete, so TestComplete works from a
    ''' fresh list rather than the one Test built.
    ''' </summary>
    Dim listNote As List(Of NoteItem) = New List(Of NoteItem)
    ''' <summary>
    ''' EntryID of the task created in InitComplete, read back in TestComplete to find and delete
    ''' that task; stays empty if InitComplete did not reach that step.
    ''' </summary>
    Dim entryId As String = String.Empty

    ''' <summary>
    ''' Error numbers written into wrapped exceptions, one per phase plus one for getListOfNewNote,
    ''' so a logged failure names the step where it started.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x8118_PreInit_Error = 74541785
        AU7x8118_Init_Error = 74541786
        AU7x8118_InitComplete_Error = 74541787
        AU7x8118_PreTest_Error = 74541788
        AU7x8118_Test_Error = 74541789
        AU7x8118_TestComplete_Error = 74541790
        AU7x8118_getListOfNewNote_Error = 74541784
    End Enum
#End Region

#Region "Overrides des propriétés"
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base property with Protected access; reads and writes pass straight through to
    ''' MyBase.Paths, so both names share one value.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return MyBase.Paths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property
#End Region

#Region "Overrides des méthodes principales"

    ''' <summary>
    ''' Each check runs only if the one before returned Ok, so a failed version, dialog or account
    ''' check stops before the later saves and before the explorer is moved to Tasks.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim tmpReady As AssignedUnit.ReadyState

            tmpReady = My.Component.PreInit.initAU(Me.Resources)
            If tmpReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return tmpReady

            'Checking Outlook version
            tmpReady = My.Component.PreInit.IsValidApplication
            If tmpReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return tmpReady

            'Checking if dialogBox is closed
            tmpReady = My.Component.PreInit.IsDialogBoxClosed()
            If tmpReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return tmpReady

            'saving registry values
            My.Component.PreInit.SaveRegistryValues(userParams)

            'Common Tasks
            tmpReady = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName(), Me.Paths)
            ' Registry values were saved just before CommonTasks, while user parameters are saved
            ' only after the account check below passes.
            If tmpReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return tmpReady

            'Checking if account is correct
            tmpReady = My.Component.PreInit.isCorrectAccount()
            If tmpReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return tmpReady

            'saving param user
            My.Component.PreInit.SaveParamUser(userParams)

            'Forcing explorer to tasks folder
            commonTools.displayExplorer(OlDefaultFolders.olFolderTasks, OlWindowState.olMaximized)

            'Final Tasks
            tmpReady = My.Component.PreInit.FinalTasks()
            If tmpReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return tmpReady
            End If
        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown unchanged so
            ' its own ErrorNumber survives; anything else is wrapped below with this phase's
            ' number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim ex1 As WindowsApplicationException
            ex1 = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU7x8118_PreInit_Error
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex1
        End Try

        ' Base PreInit runs only after every local check returned Ok, and its ReadyState becomes
        ' the result.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Execution of base methods
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            Dim tmpReady As AssignedUnit.ReadyState

            'Common tasks
            tmpReady = My.Component.Init.CommonTasks
            If tmpReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return tmpReady
            End If

            Dim folderinfo As New FolderInfos
            folderinfo.SourceFolder = Me.Paths.SourceFilePath
            folderinfo.DestinationFolder = Me.Paths.Workingfolder

            ' Redisplays whichever folder the active explorer currently shows; PreInit has just
            ' asked displayExplorer for the Tasks folder.
            commonTools.displayFolder(DirectCast(My.Component.ApplicationManager.Application, _Application).ActiveExplorer.CurrentFolder)

            'Final tasks
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim ex1 As WindowsApplicationException
            ex1 = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU7x8118_Init_Error
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex1
        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Execution of base methods
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Order matters: old tagged tasks go first, then the new task is created, then old notes are
    ''' deleted, and only then is dateInit stamped, so only notes created after cleanup are newer
    ''' than dateInit.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim task As TaskItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim tmpReady As AssignedUnit.ReadyState
            'Common tasks
            tmpReady = My.Component.InitComplete.CommonTasks
            If tmpReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return tmpReady
            End If

            'delete task JALRALOR
            Dim inbox As MAPIFolder = DirectCast(DirectCast(My.Component.ApplicationManager.Application, _Application).GetNamespace("MAPI"), _NameSpace).GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderTasks)
            Dim i As Integer = 0
            Dim taskItems As Items = inbox.Items
            ' Outlook Items are 1-based and shrink as items are deleted, so the loop runs from
            ' Count down to 1; walking upward would skip the item that slides into a deleted slot.
            For idx As Integer = taskItems.Count To 1 Step -1
                task = DirectCast(taskItems.Item(idx), TaskItem)
                ' i counts every task visited, not only deleted ones, so each delete label is
                ' distinct within the pass; for example the third task from the end, if tagged, is
                ' deleted as "JALRALORDelTask3".
                i += 1
                If task.UserProperties("JALRALOR") IsNot Nothing Then
                    ' An open window on the task is closed with its edits discarded before the
                    ' delete is attempted.
                    If commonTools.isInspectorOpened(task.GetInspector) Then task.GetInspector.Close(OlInspectorClose.olDiscard)
                    jalralorManager.deleteCompleteItem(task, "JALRALORDelTask" & i.ToString)
                End If
            Next

            ' create task
            task = DirectCast(DirectCast(My.Component.ApplicationManager.Application, _Application).CreateItem(OlItemType.olTaskItem), TaskItem)
            ' The task is saved once empty and again after its fields and tag are set; entryId is
            ' read only after the second save.
            task.Save()
            task.Subject = My.Component.Resources.AuResources.GetStringValue("subject_task")
            ' Start is tomorrow and due is three days from today: run on day D, it gives start D+1
            ' and due D+3.
            task.StartDate = Today.AddDays(1)
            task.DueDate = Today.AddDays(3)
            task.Importance = OlImportance.olImportanceHigh
            ' The JALRALOR property is what the cleanup loop above and TestComplete use to
            ' recognise this task.
            task.UserProperties.Add("JALRALOR", OlUserPropertyType.olText)
            task.Save()
            entryId = task.EntryID

            'delete Note test
            Dim folder As MAPIFolder = DirectCast(DirectCast(My.Component.ApplicationManager.Application, _Application).GetNamespace("MAPI"), _NameSpace).GetDefaultFolder(OlDefaultFolders.olFolderNotes)
            Dim x As Integer = 0
            Dim noteItems As Items = folder.Items
            For idx As Integer = noteItems.Count To 1 Step -1
                Dim notetest As NoteItem = DirectCast(noteItems.Item(idx), NoteItem)
                x += 1
                ' A note is deleted if it carries the JALRALOR property or if its body, trimmed
                ' and lowercased, equals the var_contentnote resource compared the same way; x
                ' counts visited notes as i does for tasks.
                If notetest.ItemProperties("JALRALOR") IsNot Nothing Or notetest.Body.Trim.ToLower = My.Component.Resources.AuResources.GetStringValue("var_contentnote").Trim.ToLower Then
                    If commonTools.isInspectorOpened(notetest.GetInspector) Then notetest.GetInspector.Close(OlInspectorClose.olDiscard)
                    jalralorManager.deleteCompleteItem(notetest, "JALRALORDelNote" & x.ToString)
                End If
            Next

            ' Stamped after both cleanup loops; any note whose CreationTime is later than this
            ' moment is treated by getListOfNewNote as created by the user.
            dateInit = Now()
            'Set property JALRALOR to all opening notes
            Dim inspector1 As Inspector
            ' Notes already open in an inspector get the tag on the open item only, without a save
            ' here; getListOfNewNote checks the same ItemProperties entry on open notes.
            For Each inspector1 In DirectCast(My.Component.ApplicationManager.Application, _Application).Inspectors
                If TypeOf inspector1.CurrentItem Is NoteItem Then
                    If commonTools.isInspectorOpened(inspector1) Then
                        DirectCast(inspector1.CurrentItem, NoteItem).ItemProperties.Add("JALRALOR", OlUserPropertyType.olText)
                    End If
                End If
            Next

            'Final tasks
            tmpReady = My.Component.InitComplete.FinalTasks(True)
            If tmpReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return tmpReady
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim ex1 As WindowsApplicationException
            ex1 = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU7x8118_InitComplete_Error
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex1
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' Execution of base methods
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim tmpReady As AssignedUnit.ReadyState
            'Common tasks
            tmpReady = My.Component.PreTest.CommonTasks

            If tmpReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return tmpReady
            End If

            tmpReady = My.Component.PreTest.hasExplorer()
            If tmpReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return tmpReady
            End If

            My.Component.ApplicationManager.Activate(False)

            'Final tasks
            tmpReady = My.Component.PreTest.FinalTasks
            If tmpReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReady
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim ex1 As WindowsApplicationException
            ex1 = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU7x8118_PreTest_Error
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex1
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Execution of base methods
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' result is ByRef and replaced at once, so the caller always receives a new Result. Each
    ''' outcome that does not throw returns an Ok state; pass or fail is carried in Score and
    ''' Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Dim note As NoteItem = Nothing

        ' The first check compares the active explorer's FolderPath with the default Notes
        ' folder's path in lowercase, so only that exact folder passes; a subfolder of Notes or
        ' any other folder scores 0 with Html_Response_SRF.
        Try

            ' checking if folder is set to notes folder
            If DirectCast(My.Component.ApplicationManager.Application, _Application).ActiveExplorer.CurrentFolder.FolderPath.ToLower <> DirectCast(My.Component.ApplicationManager.Application, _Application).GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderNotes).FolderPath.ToLower Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' No note created after dateInit gives score 0 with Html_Response_A.
            listNote = getListOfNewNote()
            If listNote.Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Find returns Nothing when fillnote rejects every note, that is when no new note has
            ' a non-blank subject; that case scores 0 with Html_Response_B.
            If listNote.Find(AddressOf fillnote) Is Nothing Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Does not affect the score: if a listed note is open with a non-blank subject, its
            ' window is brought to the front.
            note = listNote.Find(AddressOf inspectorOpenened)
            If note IsNot Nothing Then note.GetInspector.Activate()

            ' Reached only when the folder is Notes and at least one new note has a non-blank
            ' subject.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim ex1 As WindowsApplicationException
            ex1 = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU7x8118_Test_Error
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex1
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' If CommonTasks fails, registry values are restored unless the state is
    ''' ShowDialogAndWaitForManualAction, in which case the method returns with registry and user
    ''' parameters still as the test left them.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim task As TaskItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim tmpReady As AssignedUnit.ReadyState

            'Common tasks
            tmpReady = My.Component.TestComplete.CommonTasks

            If tmpReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If tmpReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParams)
                End If
                Return tmpReady
            End If

            'Restore param user
            My.Component.TestComplete.RestoreParamUser(userParams)

            ' close task JALRALOR
            task = commonTools.getObjectTaggedFromInspector("JALRALOR", OlItemType.olTaskItem)
            ' A task window tagged JALRALOR is closed first, discarding edits, before the same
            ' task is fetched by entryId and deleted.
            If task IsNot Nothing Then task.Close(OlInspectorClose.olDiscard)
            ' The lookup pairs the EntryID stored in InitComplete with the store ID of the default
            ' Drafts folder.
            task = commonTools.getItemFromId(entryId, DirectCast(My.Component.ApplicationManager.Application, _Application).GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderDrafts).StoreID)
            jalralorManager.deleteCompleteItem(task, "JALRALORTask117")

            ' close note opened
            Dim folder As MAPIFolder = DirectCast(My.Component.ApplicationManager.Application, _Application).GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderNotes)
            ' Rebuilt here rather than reusing Test's list, so notes created after Test ran are
            ' also closed and deleted.
            listNote = getListOfNewNote()
            Dim y As Integer = 0
            For Each item As NoteItem In listNote
                y += 1
                If commonTools.isInspectorOpened(item.GetInspector) Then item.GetInspector.Close(OlInspectorClose.olDiscard)
                ' y numbers the notes 1, 2, 3 in list order and is passed to deleteCompleteItem.
                jalralorManager.deleteCompleteItem(item, y)
            Next

            ' Walked from last to first because closing an inspector removes it from the
            ' Inspectors collection; each note window whose CreationTime matches a listed note is
            ' closed without saving.
            For inspectorIndex As Integer = DirectCast(My.Component.ApplicationManager.Application, _Application).Inspectors.Count To 1 Step -1
                Dim inspector1 As Inspector = DirectCast(My.Component.ApplicationManager.Application, _Application).Inspectors(inspectorIndex)
                If TypeOf inspector1.CurrentItem Is NoteItem Then
                    ' currentNote must be set before Exists so that equalItem compares the listed
                    ' notes against this window's note.
                    currentNote = DirectCast(inspector1.CurrentItem, NoteItem)
                    If listNote.Exists(AddressOf equalItem) Then inspector1.Close(OlInspectorClose.olDiscard)
                End If
            Next

            ' final tasks
            My.Component.TestComplete.RestoreRegistryValues(userParams)
            ' Registry values are restored right before FinalTasks, which receives this unit's
            ' Paths.
            tmpReady = My.Component.TestComplete.FinalTasks(Paths)

            If tmpReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return tmpReady
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim ex1 As WindowsApplicationException
            ex1 = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU7x8118_TestComplete_Error
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex1
        Finally
            ' Clears the local task reference on every exit path, including exceptions.
            task = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Execution of base methods
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Méthodes de la classe"

    ''' <summary>
    ''' Collects notes created after dateInit from two sources. The first is open inspectors,
    ''' skipping notes tagged JALRALOR at setup. The second is the notes folder, skipping any note
    ''' whose creation time is already in the list. An open note that was also saved is therefore
    ''' listed once.
    ''' </summary>
    Private Function getListOfNewNote() As List(Of NoteItem)
        Dim liste As List(Of NoteItem) = New List(Of NoteItem)
        Dim item As NoteItem = Nothing
        Dim folder As MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "getListOfNewNote")

        Try
            ' note opened
            For Each inspector1 As Inspector In DirectCast(My.Component.ApplicationManager.Application, _Application).Inspectors
                ' Only note inspectors that isInspectorOpened reports as open are considered;
                ' other item types in the Inspectors collection are ignored.
                If TypeOf inspector1.CurrentItem Is NoteItem Then
                    If commonTools.isInspectorOpened(inspector1) Then
                        item = DirectCast(inspector1.CurrentItem, NoteItem)
                        ' A note opened at setup carries the JALRALOR tag and is excluded even if
                        ' its creation time is recent.
                        If item.CreationTime > dateInit And item.ItemProperties("JALRALOR") Is Nothing Then liste.Add(DirectCast(inspector1.CurrentItem, NoteItem))
                    End If

                End If
            Next
            'note in the folder
            folder = DirectCast(My.Component.ApplicationManager.Application, _Application).GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderNotes)
            ' currentNote is overwritten for each folder note, so after this call it holds the
            ' last note visited; callers relying on it must set it again.
            For Each item1 As NoteItem In folder.Items
                currentNote = item1
                If Not liste.Exists(AddressOf equalItem) Then
                    ' The comparison is strict: a note whose CreationTime equals dateInit is not
                    ' counted.
                    If item1.CreationTime > dateInit Then liste.Add(item1)
                End If

            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewNote")
            Throw

        Catch ex As Exception
            Dim ex1 As WindowsApplicationException
            ex1 = New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewNote de la classe : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU7x8118_getListOfNewNote_Error
            Trace.TraceError("Error : " & ex1.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewNote")
            Throw ex1
        Finally
            ' Local references are cleared on every exit, normal or exceptional.
            folder = Nothing
            item = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewNote")
        Return liste
    End Function

    ''' <summary>
    ''' Two notes count as equal when their CreationTime values match, even if they are different
    ''' items. Any exception, such as currentNote being Nothing, yields False instead of
    ''' propagating.
    ''' </summary>
    Private Function equalItem(ByVal item As NoteItem) As Boolean
        Try
            If item.CreationTime = currentNote.CreationTime Then Return True
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True only when the note's window is open and its subject is non-blank. An open note with a
    ''' blank subject leaves the inner If without a Return, so the function returns the default
    ''' False.
    ''' </summary>
    Private Function inspectorOpenened(ByVal item As NoteItem) As Boolean
        If commonTools.isInspectorOpened(item.GetInspector) Then
            If item.Subject.Trim <> "" Then
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Predicate for Test: a Nothing subject gives False, a subject of only spaces gives False
    ''' after Trim, and a subject such as "Idea" gives True.
    ''' </summary>
    Private Function fillnote(ByVal item As NoteItem) As Boolean
        If item.Subject Is Nothing Then
            Return False
        Else
            If item.Subject.Trim <> "" Then
                Return True
            Else
                Return False
            End If
        End If

    End Function

#End Region

End Class
