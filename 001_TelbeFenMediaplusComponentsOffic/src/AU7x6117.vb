' Runs one assigned unit as an Outlook exercise, driven through the base class lifecycle PreInit,
' Init, InitComplete, PreTest, Test and TestComplete. Setup opens the Tasks view, removes leftover
' tasks and notes, creates a tagged high-importance task, and records a start time in dateInit.
' Test then scores whether the user has moved to the Notes folder and created a note after that
' time, and TestComplete deletes what was created and restores the saved user settings. Each phase
' hands its shared work to the My.Component helpers and stops at the first ReadyState that is not
' Ok. The phases share state through the fields dateInit, entryId, listNote, currentNote and
' userParameters.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports TelbeFen.Mediaplus
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools

Friend Class AU7x6117
    Inherits AssignedUnitModel

    'Déclaration des variables globales (Types de base uniquement)
    '***************************************
    'Déclaration des objets 
    'NamespaceTools
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Every deletion of tasks and notes in InitComplete and TestComplete goes through this
    ''' manager's deleteCompleteItem, each call with a name or number that differs within one pass.
    ''' </summary>
    Private jalralorManager As New Tools.JalralorFolderManager
    Private common As New Tools.Common
    Private dialogBox As New Tools.DialogBox
    '***************************************
    'Déclaration des variables 
    'Types de base
    Private dateInit As DateTime
    'Types objets
    Private currentNote As OutlookInterop.NoteItem = Nothing
    ''' <summary>
    ''' Test and TestComplete overwrite this with the result of getListOfNewNote. TestComplete's
    ''' inspector loop reads it to decide which note windows to close.
    ''' </summary>
    Private listNote As New List(Of OutlookInterop.NoteItem)
    '***************************************

    Private entryId As String = String.Empty

    ''' <summary>
    ''' Each method that wraps unexpected exceptions sets one of these consecutive numbers on the
    ''' WindowsApplicationException, so the number in a trace identifies the failing phase.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x6117_PreInit_Error = 42506565
        AU7x6117_Init_Error = 42506566
        AU7x6117_InitComplete_Error = 42506567
        AU7x6117_PreTest_Error = 42506568
        AU7x6117_Test_Error = 42506569
        AU7x6117_TestComplete_Error = 42506570
        AU7x6117_getListOfNewNote_Error = 42506571
    End Enum

    ''' <summary>
    ''' Retourne le GUID de l'UA
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            ' The local is never assigned, so the property returns the default value of Guid.
            Dim emptyGuid As Guid
            Return emptyGuid
        End Get
    End Property

    ''' <summary>
    ''' Retourne les paramètres AU
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows the base property but only forwards reads and writes to MyBase.Paths.
            ' PreInit's CommonTasks, Init and TestComplete's FinalTasks all read Paths through it.
            Return MyBase.Paths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

    ''' <summary>
    '''  pré-initialiser l'UA.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function PreInit() As ReadyState

        ' The checks below run in a fixed order. The first ReadyState that is not Ok is returned
        ' at once, and none of the later steps run, including the registry save, the account check
        ' and opening the Tasks explorer.
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try

            '*************************************
            'Init des UA , les ressources sont chargés si nécessaire
            Dim readyState As ReadyState = My.Component.PreInit.initAU(Me.Resources)
            If Not readyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If
            '*************************************

            '*************************************
            'Determiner si l'application reussie à se charger
            readyState = My.Component.PreInit.IsValidApplication
            If Not readyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If
            '***************************************
            'Determine si la boite de dialogue est fermée
            readyState = My.Component.PreInit.IsDialogBoxClosed
            If Not readyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If
            '***************************************
            'Save les valeurs en base de registre
            My.Component.PreInit.SaveRegistryValues(userParameters)

            '***************************************
            readyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Me.Paths)
            ' By this point userParameters holds the values saved to the registry just above.
            ' TestComplete restores them on every exit except one that returns
            ' ShowDialogAndWaitForManualAction.
            If Not readyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            'verifier si le compte utilisé est correct
            readyState = My.Component.PreInit.isCorrectAccount()
            ' The account check runs after CommonTasks and before SaveParamUser, so a wrong
            ' account stops PreInit before the user parameters or the Tasks explorer are touched.
            If Not readyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If
            '********************************************************

            'Initialiser les parametres utilisateur
            My.Component.PreInit.SaveParamUser(userParameters)

            'Ouvrir la nouvelle interface outlook 2013
            common.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderTasks, OutlookInterop.OlWindowState.olMaximized)

            '***************************************
            'Finaliser les traitements communs de l'UA
            readyState = My.Component.PreInit.FinalTasks
            ' Only when FinalTasks also returns Ok does control fall through to the base PreInit.
            If Not readyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return readyState
            End If

        Catch ex As WindowsApplicationException

            ' A WindowsApplicationException has already been numbered, either by a helper or by a
            ' nested wrapper, so it is rethrown unchanged to keep its original ErrorNumber and
            ' stack.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped, with the original kept as the inner exception, so
            ' callers only ever see WindowsApplicationException from this phase.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)

            wae.ErrorNumber = enuExceptionNumber.AU7x6117_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' On success the result comes from the base class rather than a fresh Ok state, so any
        ' checks the base class makes still apply.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialiser l'UA.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function Init() As ReadyState

        Dim outlookFolder As OutlookInterop.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim dirInfos As Client.Plugin.Base.Component.FileInfos = Nothing
        Dim sourceDI As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim destDi As Client.Plugin.Base.Component.FolderInfos = Nothing
        Try

            '*************************************
            'Execution des taches communs à l'initialisation des UA
            Dim readyState As ReadyState = My.Component.Init.CommonTasks
            ' If the shared init tasks report a state other than Ok, Init returns before any
            ' Outlook window is touched.
            If Not readyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Return readyState
            End If


            '***************************************
            'Afficher le explorer (case a cocher)
            sourceDI = New Client.Plugin.Base.Component.FolderInfos
            sourceDI.SourceFolder = Me.Paths.SourceFilePath
            sourceDI.DestinationFolder = Me.Paths.Workingfolder

            ' Uses the folder currently shown in the active Outlook explorer. If no explorer is
            ' active, ActiveExplorer returns Nothing, the CurrentFolder access throws, and the
            ' generic catch numbers the error AU7x6117_Init_Error.
            common.displayFolder(DirectCast((DirectCast(My.Component.ApplicationManager.Application, OutlookInterop._Application)).ActiveExplorer(), OutlookInterop._Explorer).CurrentFolder)

            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)

            wae.ErrorNumber = enuExceptionNumber.AU7x6117_Init_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw wae
        Finally
            ' Clears the local references whether Init succeeds or throws.
            sourceDI = Nothing
            dirInfos = Nothing
            destDi = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Initialisation de fin. Les traitements d'initialisation ne doivent pas entrainer une erreur bloquante.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function InitComplete() As ReadyState

        Dim mapiFolder As OutlookInterop.MAPIFolder = Nothing
        Dim task As OutlookInterop.TaskItem = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try

            '************************************
            'Execution des taches communes à la fin de l'initialisation des UA
            Dim readyState As ReadyState = My.Component.InitComplete.CommonTasks
            ' Setup stops here when the shared tasks are not Ok, so no tasks or notes have been
            ' deleted or created yet.
            If Not readyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return readyState
            End If

            '************************************
            'Supprimer toutes les taches avec la propriety JALRALOR
            mapiFolder = DirectCast((DirectCast(My.Component.ApplicationManager.Application, OutlookInterop._Application)).GetNamespace("MAPI"), OutlookInterop._NameSpace).GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderTasks)
            ' This counter is used only to build distinct deletion names.
            Dim numTask As Integer = 0
            Dim taskItems As OutlookInterop.Items = mapiFolder.Items
            ' Walks the 1-based Items collection from the end. Deleting item 3 of 3 and then item
            ' 2 leaves the indexes still to visit unchanged, whereas a forward walk would skip the
            ' item that slides into a deleted slot.
            For indexTask As Integer = taskItems.Count To 1 Step -1
                ' Every item in the Tasks folder is cast to TaskItem. An item of another type
                ' raises InvalidCastException, which ends in the generic catch with the
                ' InitComplete error number.
                task = DirectCast(taskItems(indexTask), OutlookInterop.TaskItem)
                numTask = numTask + 1
                If Not DirectCast(task, OutlookInterop._TaskItem).UserProperties("JALRALOR") Is Nothing Then
                    ' Closes any open window on the tagged task with olDiscard before deleting it,
                    ' so unsaved edits in that window are dropped.
                    If common.isInspectorOpened(DirectCast(task, OutlookInterop._TaskItem).GetInspector()) Then
                        DirectCast(DirectCast(task, OutlookInterop._TaskItem).GetInspector(), OutlookInterop._Inspector).Close(OutlookInterop.OlInspectorClose.olDiscard)
                    End If
                    ' The counter runs over every item, not just tagged ones, so names such as
                    ' "JALRALORDelTask3" may skip numbers but never repeat within one pass.
                    jalralorManager.deleteCompleteItem(task, "JALRALORDelTask" + numTask.ToString)
                End If
            Next

            '***************************************
            'creer tache
            task = DirectCast((DirectCast(My.Component.ApplicationManager.Application, OutlookInterop._Application)).CreateItem(OutlookInterop.OlItemType.olTaskItem), OutlookInterop.TaskItem)
            'important d'avoir un tache enregistrer pour ce faire
            task.Save()
            ' The subject text comes from the unit's resources, not from code.
            task.Subject = My.Component.Resources.AuResources.GetStringValue("subject_task")
            ' Both dates are relative to the current day: run on day D, the task starts on D+1 and
            ' is due on D+3.
            task.StartDate = Today.AddDays(1)
            task.DueDate = Today.AddDays(3)
            task.Importance = OutlookInterop.OlImportance.olImportanceHigh
            ' The JALRALOR property marks the task so that the cleanup loop of a later
            ' InitComplete deletes it if this run's cleanup never happens.
            task.UserProperties.Add("JALRALOR", OutlookInterop.OlUserPropertyType.olText)
            ' This second Save persists the subject, dates, importance and the added user property
            ' onto the item that the first Save already stored.
            task.Save()

            ' EntryID is read after saving. TestComplete uses it, together with the default
            ' store's StoreID, to find this task again for deletion.
            entryId = task.EntryID

            '***************************************
            'Supprimer tous les Notes comment renseigné dans la doc mais avec la propriety JALRALOR
            mapiFolder = DirectCast((DirectCast(My.Component.ApplicationManager.Application, OutlookInterop._Application)).GetNamespace("MAPI"), OutlookInterop._NameSpace).GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderNotes)
            ' Counts every note visited, so the names passed as JALRALORDelNote plus a number stay
            ' distinct within this loop.
            Dim numNote As Integer = 0
            Dim note As OutlookInterop.NoteItem = Nothing
            Dim noteItems As OutlookInterop.Items = mapiFolder.Items
            ' Deletes notes while iterating, so it also walks backwards from Count down to 1.
            For indexNote As Integer = noteItems.Count To 1 Step -1
                note = DirectCast(noteItems(indexNote), OutlookInterop.NoteItem)
                numNote = numNote + 1
                ' A note is removed if it carries the JALRALOR item property, or if its trimmed,
                ' lowercased body equals the trimmed, lowercased resource text var_contentnote.
                ' Because the condition uses Or, the body comparison is evaluated even when the
                ' property is present.
                If Not DirectCast(note, OutlookInterop._NoteItem).ItemProperties("JALRALOR") Is Nothing Or DirectCast(note, OutlookInterop._NoteItem).Body.Trim.ToLower = My.Component.Resources.AuResources.GetStringValue("var_contentnote").Trim.ToLower Then
                    If common.isInspectorOpened(DirectCast(note, OutlookInterop._NoteItem).GetInspector()) Then
                        DirectCast(DirectCast(note, OutlookInterop._NoteItem).GetInspector(), OutlookInterop._Inspector).Close(OutlookInterop.OlInspectorClose.olDiscard)
                    End If
                    ' Notes are matched through ItemProperties, whereas the task loop above
                    ' matches through UserProperties.
                    jalralorManager.deleteCompleteItem(note, "JALRALORDelNote" + numNote.ToString)
                End If
            Next

            ' Taken after both cleanups and after the task is created, so none of those setup
            ' actions can make a note look newer than this time stamp.
            dateInit = Now

            ' Any note already open in a window at setup is tagged with JALRALOR, so
            ' getListOfNewNote ignores it even if its creation time is later than dateInit.
            For Each _inspector As OutlookInterop.Inspector In (DirectCast(My.Component.ApplicationManager.Application, OutlookInterop._Application)).Inspectors
                ' The TypeOf check restricts tagging to note windows, so the casts that follow
                ' cannot fail on mail, task or other items.
                If TypeOf DirectCast(_inspector, OutlookInterop._Inspector).CurrentItem Is OutlookInterop.NoteItem Then
                    If common.isInspectorOpened(_inspector) Then
                        DirectCast(DirectCast(_inspector, OutlookInterop._Inspector).CurrentItem, OutlookInterop._NoteItem).ItemProperties.Add("JALRALOR", OutlookInterop.OlUserPropertyType.olText)
                    End If
                End If
            Next

            ' FinalTasks runs last, after the deletions, the task creation and the tagging of open
            ' notes.
            readyState = My.Component.InitComplete.FinalTasks
            If Not readyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return readyState
            End If
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text matches Init's, but the ErrorNumber differs, so the two phases can
            ' still be told apart.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)

            wae.ErrorNumber = enuExceptionNumber.AU7x6117_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        ' On success the base class supplies the final ReadyState.
        Return MyBase.InitComplete()
    End Function


#Region "Test de l'UA"

    ''' <summary>
    ''' Pré-test de l'UA. Les tests ignorés à ce niveau se terminent automatiquement en erreur.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function PreTest() As ReadyState

        Dim mapiFolder As OutlookInterop.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try

            '************************************
            'Execution des taches communes au pré-test des UA
            Dim readyState As ReadyState = My.Component.PreTest.CommonTasks
            ' As in the other phases, the checks are ordered and the first state that is not Ok is
            ' returned without running the rest.
            If Not readyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            'Execution des taches specifiques au pré-test des UA
            readyState = My.Component.PreTest.hasExplorer
            ' Test reads ActiveExplorer().CurrentFolder, so the explorer check here has to pass
            ' before Test runs.
            If Not readyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            My.Component.ApplicationManager.Activate(False)

            readyState = My.Component.PreTest.FinalTasks
            ' After the explorer check, PreTest calls the application manager's Activate with
            ' False, then ends on this FinalTasks check.
            If Not readyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return readyState
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)

            wae.ErrorNumber = enuExceptionNumber.AU7x6117_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        ' Reaching here means the shared checks, the explorer check and FinalTasks all returned
        ' Ok.
        Return MyBase.PreTest()
    End Function


    ''' <summary>
    ''' Builds a new Result into the ByRef parameter and scores it. The score is 0 with message
    ''' Html_Response_A if the active folder is not the default Notes folder, 0 with Html_Response_B
    ''' if no new note is found, and 100 otherwise. Each of these outcomes returns an Ok ReadyState,
    ''' so a failed exercise shows only in Score and Message, while unexpected errors are thrown.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim note As OutlookInterop.NoteItem = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        'Creer un objet result
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' The folder check compares FolderPath strings after lowercasing both, so differences in
        ' case alone do not fail the test.
        Try
            'Verifier que le dossier courant est le dossier des notes
            If Not DirectCast((DirectCast(My.Component.ApplicationManager.Application, OutlookInterop._Application)).ActiveExplorer(), OutlookInterop._Explorer).CurrentFolder.FolderPath.ToLower = DirectCast((DirectCast(My.Component.ApplicationManager.Application, OutlookInterop._Application)).GetNamespace("MAPI"), OutlookInterop._NameSpace).GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderNotes).FolderPath.ToLower() Then
                '*************************************
                result.Score = 0
                ' Returns immediately, so getListOfNewNote is not called and listNote keeps its
                ' previous contents.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Replaces the field with the notes created after dateInit, drawn from open note
            ' windows and from the Notes folder.
            listNote = getListOfNewNote()

            ' An empty list means no note was created after InitComplete recorded dateInit.
            If listNote.Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Find returns the first note in the list whose window is open, or Nothing when every
            ' new note has been closed.
            note = listNote.Find(AddressOf inspectorOpenened)

            'afficher le note crée s'il n'a pas eté ferme
            If Not note Is Nothing Then
                ' Brings the open note's window forward so the user sees it next to the result.
                DirectCast(DirectCast(note, OutlookInterop._NoteItem).GetInspector(), OutlookInterop._Inspector).Activate()
            End If

            ' Any note that qualifies earns the full score; the count and content of notes are not
            ' checked.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)

            wae.ErrorNumber = enuExceptionNumber.AU7x6117_Test_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Test")
        ' Reached only after the scoring branch at the end of the Try. The earlier zero-score
        ' branches return Ok themselves.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Finalisation du test de l'UA. Les traitements doivent être les plus exhaustifs possibles.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function TestComplete() As ReadyState

        Dim i As Integer = 0
        Dim mapiFolder As OutlookInterop.MAPIFolder = Nothing
        Dim readyState As ReadyState
        Dim task As OutlookInterop.TaskItem = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try

            '*************************************
            'Finaliser les traitements de l'UA
            readyState = My.Component.TestComplete.CommonTasks
            ' When the shared tasks fail, the registry values are restored and the state returned,
            ' except for ShowDialogAndWaitForManualAction. In that state the registry is left as
            ' it is and the state is returned unchanged.
            If Not readyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                If Not readyState.ReadyState = ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return readyState
            End If

            ' Pairs with SaveParamUser in PreInit, and runs only when the shared tasks succeed.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            '***************************************
            'Supprimer la tache crée dans la boite de dialogue
            task = DirectCast(common.getObjectTaggedFromInspector("JALRALOR", OutlookInterop.OlItemType.olTaskItem), OutlookInterop.TaskItem)
            ' Only when a tagged task is found open in a window is that window closed with
            ' olDiscard.
            If Not task Is Nothing Then
                DirectCast(task, OutlookInterop._TaskItem).Close(OutlookInterop.OlInspectorClose.olDiscard)
            End If

            '***************************************
            'Supprimer la tache dans l'item outlook
            'supprimer élément crée dans la boite de dialogue
            task = DirectCast(common.getItemFromId(entryId, DirectCast((DirectCast(My.Component.ApplicationManager.Application, OutlookInterop._Application)).GetNamespace("MAPI"), OutlookInterop._NameSpace).GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderDrafts).StoreID), OutlookInterop.TaskItem)

            'supprimer élément crée depuis l'interface outlook si l'action est bien effectuer
            jalralorManager.deleteCompleteItem(task, "JALRALORTask117")

            '***************************************
            'Supprimer tous les Notes comment renseigné dans la doc mais avec la propriety JALRALOR
            mapiFolder = DirectCast((DirectCast(My.Component.ApplicationManager.Application, OutlookInterop._Application)).GetNamespace("MAPI"), OutlookInterop._NameSpace).GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderNotes)

            ' Before this, the task created in InitComplete is looked up by entryId in the store
            ' of the default Drafts folder and deleted under the name JALRALORTask117. The note
            ' list is then recomputed, so notes created after Test ran are removed too.
            listNote = getListOfNewNote()
            Dim numNote As Integer = 0
            ' Deleting from listNote's own copy of the items, not from the folder's Items
            ' collection, so a forward walk is fine here.
            For Each item As OutlookInterop.NoteItem In listNote

                numNote = numNote + 1

                ' An open window is closed with olDiscard before its note is deleted, as in
                ' InitComplete.
                If common.isInspectorOpened(DirectCast(item, OutlookInterop._NoteItem).GetInspector()) Then
                    DirectCast(DirectCast(item, OutlookInterop._NoteItem).GetInspector(), OutlookInterop._Inspector).Close(OutlookInterop.OlInspectorClose.olDiscard)
                End If

                ' Passes the 1-based counter where the other calls pass a text name, which still
                ' gives each note in this loop a distinct value.
                jalralorManager.deleteCompleteItem(item, numNote)

            Next

            '***************************************
            'fermer tous l'interface outlook
            For inspectorIndex As Integer = (DirectCast(My.Component.ApplicationManager.Application, OutlookInterop._Application)).Inspectors.Count To 1 Step -1
                ' Indexes run from Count down to 1, because closing an inspector removes it from
                ' the Inspectors collection.
                Dim _inspector As OutlookInterop.Inspector = (DirectCast(My.Component.ApplicationManager.Application, OutlookInterop._Application)).Inspectors(inspectorIndex)
                If TypeOf DirectCast(_inspector, OutlookInterop._Inspector).CurrentItem Is OutlookInterop.NoteItem Then
                    ' equalItem compares against the currentNote field, so the field has to be set
                    ' before the Exists call below.
                    currentNote = DirectCast(DirectCast(_inspector, OutlookInterop._Inspector).CurrentItem, OutlookInterop.NoteItem)

                    ' Matching is by CreationTime through equalItem, so any window whose note has
                    ' the same creation time as a listed note is closed.
                    If listNote.Exists(AddressOf equalItem) Then
                        DirectCast(_inspector, OutlookInterop._Inspector).Close(OutlookInterop.OlInspectorClose.olDiscard)
                    End If
                End If
            Next

            ' The registry values saved in PreInit are restored only after all the items created
            ' during the test are gone. FinalTasks then receives Paths.
            My.Component.TestComplete.RestoreRegistryValues(userParameters)
            'Fermer l'application
            My.Component.TestComplete.FinalTasks(Paths)


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)

            wae.ErrorNumber = enuExceptionNumber.AU7x6117_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

            Throw wae
        Finally
            ' Clears the local references whether cleanup succeeds or throws.
            task = Nothing
            mapiFolder = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' On success the base class supplies the final ReadyState.
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' Builds the list of new notes in two passes. The first takes open note windows with a
    ''' creation time after dateInit and no JALRALOR property. The second adds notes from the
    ''' default Notes folder created after dateInit that are not already listed, and this pass
    ''' checks only CreationTime.
    ''' </summary>
    Private Function getListOfNewNote() As List(Of OutlookInterop.NoteItem)
        Dim actualList As New List(Of OutlookInterop.NoteItem)
        Dim note As OutlookInterop.NoteItem = Nothing
        Dim mapiFolder As OutlookInterop.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "getListOfNewNote")

        Try

            'recuperer la note qui a été ouverte en même temps
            For Each _inspector As OutlookInterop.Inspector In (DirectCast(My.Component.ApplicationManager.Application, OutlookInterop._Application)).Inspectors
                ' Only note windows reported open by common.isInspectorOpened are considered in
                ' this first pass.
                If TypeOf DirectCast(_inspector, OutlookInterop._Inspector).CurrentItem Is OutlookInterop.NoteItem Then
                    If common.isInspectorOpened(_inspector) Then
                        note = DirectCast(DirectCast(_inspector, OutlookInterop._Inspector).CurrentItem, OutlookInterop.NoteItem)

                        ' A note counts as new only if it was created after dateInit and has
                        ' no JALRALOR property, so notes that were already open during setup
                        ' and were tagged then are never scored.
                        If DirectCast(note, OutlookInterop._NoteItem).CreationTime > dateInit And DirectCast(note, OutlookInterop._NoteItem).ItemProperties("JALRALOR") Is Nothing Then
                            ' Adds the window's current item, which is the same note just tested.
                            actualList.Add(DirectCast(DirectCast(_inspector, OutlookInterop._Inspector).CurrentItem, OutlookInterop.NoteItem))
                        End If
                    End If
                End If
            Next

            'récupérer la note si exists dans outlook
            mapiFolder = DirectCast((DirectCast(My.Component.ApplicationManager.Application, OutlookInterop._Application)).GetNamespace("MAPI"), OutlookInterop._NameSpace).GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderNotes)
            ' Each item in the Notes folder is cast to NoteItem. A non-note item raises
            ' InvalidCastException, which is wrapped with the getListOfNewNote error number.
            For Each folderNote As OutlookInterop.NoteItem In mapiFolder.Items
                ' equalItem reads currentNote, so this assignment has to come before Exists. Two
                ' notes with identical CreationTime count as one, so the second would not be
                ' added.
                currentNote = folderNote
                If Not actualList.Exists(AddressOf equalItem) Then

                    ' The comparison is strict: a note whose CreationTime equals dateInit is not
                    ' counted as new.
                    If DirectCast(folderNote, OutlookInterop._NoteItem).CreationTime > dateInit Then
                        actualList.Add(folderNote)
                    End If
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "getListOfNewNote")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewNote de la classe : " & Me.GetType().ToString(), ex)

            wae.ErrorNumber = enuExceptionNumber.AU7x6117_getListOfNewNote_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "getListOfNewNote")
            Throw wae
        Finally

            mapiFolder = Nothing
            note = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "getListOfNewNote")
        ' Returns an empty list, never Nothing, when no note qualifies.
        Return actualList
    End Function

    ''' <summary>
    ''' The predicate for List.Exists compares a note's CreationTime with the currentNote field. Any
    ''' exception, such as currentNote being Nothing, gives False, so a failed comparison counts as
    ''' no match.
    ''' </summary>
    Private Function equalItem(ByVal item As OutlookInterop.NoteItem) As Boolean
        Try
            If DirectCast(item, OutlookInterop._NoteItem).CreationTime = DirectCast(currentNote, OutlookInterop._NoteItem).CreationTime Then
                Return True
            End If

            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The predicate for List.Find returns True when common.isInspectorOpened reports the note's
    ''' window, obtained through GetInspector, as open.
    ''' </summary>
    Private Function inspectorOpenened(ByVal item As OutlookInterop.NoteItem) As Boolean
        'recuperer l'element et verifier si in déja construit un inspector

        If (common.isInspectorOpened(DirectCast(item, OutlookInterop._NoteItem).GetInspector)) Then
            Return True

        End If

        Return False
    End Function
End Class 'AU
