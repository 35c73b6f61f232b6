' Implements one Outlook exercise unit through the base model's phases PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, each returning early with any non-Ok ReadyState a
' checked step gives back. Init copies a sample file to the working folder and fills an exercise
' folder under the Inbox with items. InitComplete sets a view on the folder the explorer shows and
' records which search folders the default store already holds. Test compares the store's search
' folders against that record and scores 100 only when some new search folder has items and every
' mail item in it reports an attachment. TestComplete restores the saved user settings and
' registry values, deletes the new search folders and removes the exercise view. The fields are
' shared across these calls, so InitComplete must run before Test and TestComplete, and equalItem
' reads whichever folder was last stored in currentFolder.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports Microsoft.Office.Interop.Outlook

Friend Class AU7x8204
    Inherits AssignedUnitModel

#Region "Members"
    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser during PreInit and handed back to
    ''' RestoreParamUser and RestoreRegistryValues in TestComplete, so the same instance must live
    ''' across all phases of one run.
    ''' </summary>
    Private userParams As New UserParameters
    ''' <summary>
    ''' Creates the exercise folder and its items in Init, applies the view in InitComplete and
    ''' removes that view in TestComplete.
    ''' </summary>
    Private jalralorManager As New JalralorFolderManager
    Private commonTools As New Tools.Common
    Private dialogBoxTools As New DialogBox
    ''' <summary>
    ''' Cursor for the EntryID comparison in equalItem: getListOfNewFolder and deleteFolderSearch
    ''' set it to the folder being examined right before passing equalItem to List.Exists. Init
    ''' declares its own local of the same name, which does not touch this field.
    ''' </summary>
    Private currentFolder As MAPIFolder = Nothing
    ''' <summary>
    ''' Snapshot of the default store's search folders taken in InitComplete; any search folder
    ''' whose EntryID is not in here counts as created by the user.
    ''' </summary>
    Private listInitFolder As New List(Of MAPIFolder)
    ''' <summary>
    ''' Search folders found new by getListOfNewFolder; Test reads it for scoring and
    ''' deleteFolderSearch refreshes it before deleting.
    ''' </summary>
    Private listFinalFolder As New List(Of MAPIFolder)
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' liste des erreurs spécifique dans la classe
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' AU7x8204_PreInit
        ''' </summary>
        ''' <remarks></remarks>
        AU7x8204_PreInit_Error = 74541820

        ''' <summary>
        ''' AU7x8204_Init
        ''' </summary>
        ''' <remarks></remarks>
        AU7x8204_Init_Error = 74541821

        ''' <summary>
        ''' AU7x8204_InitComplete
        ''' </summary>
        ''' <remarks></remarks>
        AU7x8204_InitComplete_Error = 74541822

        ''' <summary>
        ''' AU7x8204_PreTest
        ''' </summary>
        ''' <remarks></remarks>
        AU7x8204_PreTest_Error = 74541823

        ''' <summary>
        ''' AU7x8204_Test
        ''' </summary>
        ''' <remarks></remarks>
        AU7x8204_Test_Error = 74541824

        ''' <summary>
        ''' AU7x8204_TestComplete
        ''' </summary>
        ''' <remarks></remarks>
        AU7x8204_TestComplete_Error = 74541825

        ''' <summary>
        ''' AU7x8204_getListOfNewFolder
        ''' </summary>
        ''' <remarks></remarks>
        AU7x8204_getListOfNewFolder_Error = 74541826

    End Enum
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the component-specific type: the getter casts whatever the base
    ''' holds, so the base must hold a Component.Paths or the cast fails, and the setter writes
    ''' straight to the base so both views share one object.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return CType(MyBase.Paths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' pré-initialisation pour la classe AU7x8204
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try

            Dim currentReadystate As AssignedUnit.ReadyState
            ' The checks run as a fixed chain starting with initAU on the unit's Resources; each
            ' later step runs only when all before it returned Ok, and the first non-Ok state is
            ' returned unchanged.
            currentReadystate = My.Component.PreInit.initAU(Resources)
            If currentReadystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadystate
            End If

            'test that Outlook is the current application
            currentReadystate = My.Component.PreInit.IsValidApplication()
            If currentReadystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadystate
            End If

            'test that no dialogbox is opening
            currentReadystate = My.Component.PreInit.IsDialogBoxClosed()
            If currentReadystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadystate
            End If

            'sauvegarde des valeurs de la base de registre dans la classe userParameters
            My.Component.PreInit.SaveRegistryValues(userParams)

            ' Registry values are saved just above, after the application and dialog checks and
            ' before CommonTasks, so an early return from those first checks leaves userParams
            ' without them.
            currentReadystate = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If currentReadystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadystate
            End If

            'Vérification de la présence d'un compte dans Outlook
            currentReadystate = My.Component.PreInit.isCorrectAccount()
            If currentReadystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadystate
            End If

            'sauvegarde des paramètres de l'utilisateur
            My.Component.PreInit.SaveParamUser(userParams)

            'Outlook view displayed
            commonTools.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)

            ' Runs only after the account check passed, user parameters were saved and the Inbox
            ' was displayed; a non-Ok state here is returned instead of the base PreInit result.
            currentReadystate = My.Component.PreInit.FinalTasks()
            If currentReadystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return currentReadystate
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException from the helpers passes up unchanged; any other
            ' exception is wrapped below with PreInit_Error, so callers see one exception type
            ' carrying a phase-specific number.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8204_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Reached only when every checked step returned Ok; the base class then supplies the state
        ' returned for the phase.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Initialisation de la classe AU7x8204
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim data As Client.Plugin.Base.Component.FileInfos = Nothing
        ' Local variable that hides the currentFolder field inside Init, so the exercise folder
        ' created here is not kept for equalItem or the other methods.
        Dim currentFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            Dim currentReadystate As AssignedUnit.ReadyState
            'tâches communes d'initialisation pour les évènements
            currentReadystate = My.Component.Init.CommonTasks()
            If currentReadystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Return currentReadystate
            End If
            'Copy files in the working folder
            Dim folderData As New Client.Plugin.Base.Component.FolderInfos
            ' Source and destination come from the same Paths object passed to CommonTasks in
            ' PreInit; the resource keys "File_SourceName_1" and "File_DestinationName_1" name the
            ' single file copied.
            With folderData
                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths.Workingfolder
            End With
            data = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderData.FileInfosList.Add(data)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderData, False)
            ' The exercise folder is created under the Inbox before the sample items are
            ' copied into it. createJalralorItems needs that folder.
            currentFolder = jalralorManager.createJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)
            'Copie les éléments dans dossier JALRALOR de l'exercice
            jalralorManager.createJalralorItems(currentFolder, Paths)
            ' InitComplete later applies its view to whatever folder the active explorer shows,
            ' not to a folder handed over from here.
            commonTools.displayFolder(currentFolder)
            My.Component.Init.FinalTasks()
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8204_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw newEx
        Finally
            ' Clears the FileInfos reference on every exit path, including after an exception is
            ' rethrown.
            data = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Initialisation complete
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

            Dim currentReadystate As AssignedUnit.ReadyState

            currentReadystate = My.Component.InitComplete.CommonTasks()
            If currentReadystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return currentReadystate
            End If

            ' Applies a message view named "JALRALOR", sorted by received date, to the folder the
            ' active explorer shows when this line runs.
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, JalralorFolderManager.viewType.messageView, JalralorFolderManager.sort.byReceivedDate, True)

            ' Records every search folder in the default store before the exercise starts; the
            ' Folders collection is 1-based, hence the loop from 1 to Count. Example: with search
            ' folders A and B here, listInitFolder holds A and B, and a folder C made later is the
            ' only one getListOfNewFolder returns.
            Dim searchFolders As Folders = My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetSearchFolders()
            For indexNumberFolder As Integer = 1 To searchFolders.Count
                ' Entries are appended, not replaced, so a second InitComplete call on one
                ' instance lists each folder twice; the Exists lookup in getListOfNewFolder gives
                ' the same answer with duplicates.
                Me.listInitFolder.Add(searchFolders(indexNumberFolder))
            Next

            currentReadystate = My.Component.InitComplete.FinalTasks(True)

            If currentReadystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return currentReadystate
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8204_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")


        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' pré-test de la classe AU7x8204
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            Dim currentReadystate As AssignedUnit.ReadyState
            'tâches communes à tous les pré-tests
            currentReadystate = My.Component.PreTest.CommonTasks()
            If currentReadystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadystate
            End If

            'tester la présence d'un explorer Outlook
            currentReadystate = My.Component.PreTest.hasExplorer()
            If currentReadystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadystate
            End If

            'Activation de l'application
            My.Component.ApplicationManager.Activate(False)

            'tester La présence de la vue
            currentReadystate = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer, OlItemType.olMailItem)
            ' The application is activated just above before ActiveExplorer is read, so
            ' hasCorrectExplorer checks the explorer that is topmost after activation, against
            ' OlItemType.olMailItem.
            If currentReadystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadystate
            End If

            'Vérifie la présence de pièces jointes dans un seul élément
            currentReadystate = My.Component.PreTest.hasStillAttachments()
            If currentReadystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadystate
            End If

            currentReadystate = My.Component.PreTest.FinalTasks()
            If currentReadystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return currentReadystate
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8204_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' TEST
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' result is replaced with a new Result before any check, so whatever the caller passed in
        ' is discarded and a score is set whenever Test returns normally.
        result = New Result

        Try

            ' Kept in the field; deleteFolderSearch overwrites it later during TestComplete.
            listFinalFolder = getListOfNewFolder()

            ' No search folder created since InitComplete gives score 0 with the
            ' "Html_Response_SRF" message, while the ReadyState stays Ok because grading itself
            ' finished.
            If listFinalFolder.Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Passes when at least one new folder satisfies findAttachments. Example: new folders
            ' C (empty) and D (two mails, both with attachments) give False for C and True for D,
            ' so the score is 100; if one of D's mails had no attachment, both fail and the score
            ' is 0 with "Html_Response_A".
            If Not listFinalFolder.Exists(AddressOf findAttachments) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8204_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' TestComplete
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            Dim currentReadystate As AssignedUnit.ReadyState
            ' ShowDialogAndWaitForManualAction leaves the registry as it is; every other non-Ok
            ' state restores the saved registry values before returning, and user parameters are
            ' not restored on this path.
            currentReadystate = My.Component.TestComplete.CommonTasks()
            If currentReadystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If currentReadystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParams)
                End If
                Return currentReadystate
            End If

            'restauration des paramètres de l'utilisateur
            My.Component.TestComplete.RestoreParamUser(userParams)

            ' Calls deleteFolderSearch once per search folder present now, since the loop bound is
            ' evaluated once at the start; each pass recomputes which folders are new and deletes
            ' them. Example: 3 folders with 1 new gives 3 passes, the first deletes it and the
            ' other two find nothing.
            For indexFolder As Integer = My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetSearchFolders().Count To 1 Step -1
                deleteFolderSearch()
            Next

            ' Looks the exercise folder up again under the Inbox rather than keeping it from Init,
            ' then removes the JALRALOR view from it.
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox))

            'restaure les valeurs de la base de registre enregistrées initialement dans la classe userParameters
            My.Component.TestComplete.RestoreRegistryValues(userParams)

            ' Registry values are restored just above, after user parameters and folder cleanup,
            ' and FinalTasks receives the same Paths used in PreInit and Init.
            currentReadystate = My.Component.TestComplete.FinalTasks(Paths)
            If currentReadystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadystate
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8204_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' récupérer la nouvelle liste des dossiers de recherche
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getListOfNewFolder() As List(Of MAPIFolder)
        ' Returns, in store order, each search folder whose EntryID matches no folder in
        ' listInitFolder; an empty list means no search folder was created since InitComplete.
        Dim listNewFolder As New List(Of MAPIFolder)
        Dim searchFolders As Folders = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "getListOfNewFolder")

        Try
            searchFolders = My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetSearchFolders()
            For indexNumberFolder As Integer = 1 To searchFolders.Count
                ' Sets the shared cursor before the Exists call, because equalItem receives the
                ' listed folder as its argument and reads the candidate from this field.
                currentFolder = searchFolders(indexNumberFolder)
                If Not Me.listInitFolder.Exists(AddressOf Me.equalItem) Then
                    listNewFolder.Add(Me.currentFolder)
                End If
            Next

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "getListOfNewFolder")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewFolder de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8204_getListOfNewFolder_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "getListOfNewFolder")
            Throw newEx
        Finally
            ' Releases only the local collection reference; folders already placed in
            ' listNewFolder stay in the returned list.
            searchFolders = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "getListOfNewFolder")
        Return listNewFolder
    End Function

    ''' <summary>
    ''' Comparer deux éléments de dossiers MapiFolder
    ''' </summary>
    ''' <param name="item"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function equalItem(ByVal item As MAPIFolder) As Boolean

        ' Identity is decided by EntryID rather than object reference, since each GetSearchFolders
        ' call can hand back separate COM wrappers for the same folder.
        If item.EntryID = currentFolder.EntryID Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' rechercher les éléments avec au moins une piece jointe
    ''' </summary>
    ''' <param name="Folder"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function findAttachments(ByVal Folder As MAPIFolder) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString(), "findAttachments")
        ' An empty folder fails at once, so a new search folder that matches nothing never earns
        ' the score.
        If Folder.Items.Count = 0 Then
            TraceHelp.FinTrace(Me.GetType.ToString(), "findAttachments")
            Return False
        End If

        ' Only MailItem entries are checked and other item types are skipped, so a folder holding
        ' only non-mail items passes.
        For Each Item As Object In Folder.Items
            Dim currentMail As MailItem
            If TypeOf Item Is MailItem Then
                currentMail = CType(Item, MailItem)

                ' A mail counts as having attachments if its Attachments collection is non-empty
                ' or, read through AndAlso only when that count is 0, if the
                ' "urn:schemas:httpmail:hasattachment" property is True; the first mail failing
                ' both ends the scan with False. An exception from GetProperty is not caught here
                ' and reaches the handler in Test.
                If currentMail.Attachments.Count = 0 AndAlso
                    Not CBool(currentMail.PropertyAccessor.GetProperty("urn:schemas:httpmail:hasattachment")) Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "findAttachments")
                    Return False
                End If
            End If
        Next
        TraceHelp.FinTrace(Me.GetType.ToString(), "findAttachments")
        ' Every mail item passed, so the folder qualifies.
        Return True
    End Function

    ''' <summary>
    ''' Effacement des dossiers de recherche du 2ème exercice
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub deleteFolderSearch()
        Dim searchFolders As Folders = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "deleteFolderSearch")

        Try
            searchFolders = My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetSearchFolders()
            ' Refreshes listFinalFolder against the InitComplete snapshot, so only folders created
            ' since then are deleted; this also moves the currentFolder cursor.
            listFinalFolder = Me.getListOfNewFolder()
            ' Walks backwards so that deleting a folder does not move the 1-based positions of the
            ' folders not yet visited.
            For indexNumberFolder As Integer = searchFolders.Count To 1 Step -1
                Me.currentFolder = searchFolders(indexNumberFolder) ' récupération du dossier sur lequel effectuer l'action
                If listFinalFolder.Exists(AddressOf equalItem) Then
                    currentFolder.Delete()
                End If

            Next

        Catch ex As Exception
            ' Failures are logged and not rethrown, so TestComplete goes on to remove the view and
            ' restore the registry even if a deletion fails.
            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "deleteFolderSearch")
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "deleteFolderSearch")
    End Sub

    ''' <summary>
    ''' Reads the Attachments property by late-bound reflection, so it accepts any object exposing
    ''' that property, and returns Nothing when the call fails for any reason.
    ''' </summary>
    Private Function getAttachments(ByVal oObject As Object) As Object
        TraceHelp.DebutTrace(Me.GetType.ToString(), "getAttachments")
        Try
            Return oObject.GetType.InvokeMember("Attachments", System.Reflection.BindingFlags.GetProperty, Nothing, oObject, New Object() {})
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString(), "getAttachments")
            Return Nothing
        Finally
            TraceHelp.FinTrace(Me.GetType.ToString(), "getAttachments")
        End Try
    End Function

End Class
