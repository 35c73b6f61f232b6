' Runs one Outlook exercise through the six lifecycle phases that AssignedUnitModel defines.
' PreInit checks the environment and saves the user's registry values and parameters. Init copies
' the exercise file and builds and fills the exercise folder under the Inbox, and InitComplete
' clears leftovers and resets the view. PreTest confirms the folder exists, and Test scores what
' the user did to the tagged item mail-3. TestComplete deletes the test items, removes the
' exercise view and restores what PreInit saved. Every phase turns unexpected exceptions into a
' WindowsApplicationException that carries its own phase number.
Imports System.Runtime.InteropServices

Imports proj = TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.My.Component
Imports Status = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports Microsoft.Office.Interop


Friend Class AU7x6112
    Inherits AssignedUnitModel

    'Representation numerique des numeros d'exceptions utilisees dans cette classe
    'Son origine reside sur les onglets de l'excel VSTS de recensement de vos exceptions
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase's catch-all handler stamps one of these numbers on the exception it builds.
        ''' The values are consecutive, so the last digit names the phase: 0 for PreInit through 5
        ''' for TestComplete.
        ''' </summary>
        AU7x6112_PreInit_Error = 42506530
        AU7x6112_Init_Error = 42506531
        AU7x6112_InitComplete_Error = 42506532
        AU7x6112_PreTest_Error = 42506533
        AU7x6112_Test_Error = 42506534
        AU7x6112_TestComplete_Error = 42506535
    End Enum

    'Variables globales
    Private userParameters As New UserParameters
    ''' <summary>
    ''' Finds, creates, fills and views the exercise folder under the Inbox. Init, PreTest, Test and
    ''' TestComplete each look the folder up again through this object rather than keeping a
    ''' reference between phases.
    ''' </summary>
    Private jalralorManager As New JalralorFolderManager
    Private common As New Tools.Common
    Private dialogBox As New DialogBox

    ''' <summary>
    ''' Ce GUID doit être unique pour chaque exercice.
    ''' Vous pouvez utiliser cette appli pour le générer : GUIDGEN.EXE
    ''' </summary>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property 'GUID de l'AU
    ''' <summary>
    ''' Shadows the base property and forwards both get and set to MyBase.Paths, so the value lives
    ''' in the base class. PreInit, Init, InitComplete and TestComplete read the source and working
    ''' folders through it.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths

        Get
            Return MyBase.Paths
        End Get

        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

    'Methodes de l'interface Assigned Unit
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Checks run in a fixed order, and the first result that is not Ok is handed back
        ' unchanged, so no later step runs. Registry values are saved before CommonTasks, but user
        ' parameters are saved only after the account check passes.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            result = proj.PreInit.initAU(Me.Resources)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

            result = proj.PreInit.IsValidApplication()
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

            result = proj.PreInit.IsDialogBoxClosed()
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

            proj.PreInit.SaveRegistryValues(userParameters)

            result = proj.PreInit.CommonTasks(proj.Resources.AuResources.ApplicationProcessName, Paths)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

            result = proj.PreInit.isCorrectAccount
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

            proj.PreInit.SaveParamUser(userParameters)

            ' The Inbox is shown in a maximized explorer; the exercise folder that Init creates
            ' sits under this same default folder.
            common.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            result = proj.PreInit.FinalTasks()
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

        Catch wape As Common.Exceptions.WindowsApplicationException
            ' An exception that is already a WindowsApplicationException passes through with its
            ' original error number. Any other exception is wrapped with this phase's number,
            ' traced and rethrown; every phase below follows the same pattern.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch exp As Exception
            Dim wape As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exp)
            wape.ErrorNumber = enuExceptionNumber.AU7x6112_PreInit_Error
            Trace.TraceError("Error : " & wape.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wape

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every check returned Ok, so the base implementation supplies the final
        ' ready state.
        Return MyBase.PreInit

    End Function
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim Folder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim folderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim item As Client.Plugin.Base.Component.FileInfos
        Dim destinationFolder As Client.Plugin.Base.Component.FolderInfos

        Try

            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' If CommonTasks is not Ok, nothing is copied or created.
            result = proj.Init.CommonTasks
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return result
            End If

            ' Describes one copy from Paths.SourceFilePath to Paths.Workingfolder. The file names
            ' come from the resource keys File_SourceName_1 and File_DestinationName_1, so copying
            ' another file means adding another FileInfos to FileInfosList.
            folderInfos = New Client.Plugin.Base.Component.FolderInfos
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.Workingfolder

            item = New Client.Plugin.Base.Component.FileInfos( _
            proj.Resources.AuResources.GetStringValue("File_SourceName_1"), _
            proj.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(item)

            ' The copy runs before the exercise folder is built. InitComplete later empties
            ' Paths.Workingfolder, so the copied file exists only between Init and InitComplete.
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            'On cree le dossier de l'exercice
            jalralorManager.createJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)

            'On recupere le dossier exercice
            Folder = jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)

            'On copie les elements necessaires a l'exercice
            jalralorManager.createJalralorItems(Folder, Paths)

            'On affiche le dossier Jalralor
            common.displayFolder(Folder)

            proj.Init.FinalTasks()

        Catch wape As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch exp As Exception
            Dim wape As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            wape.ErrorNumber = enuExceptionNumber.AU7x6112_Init_Error
            Trace.TraceError("Error : " & wape.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wape

        Finally
            ' Runs in Finally, so the locals are cleared whether Init returns early, completes or
            ' throws.
            folderInfos = Nothing
            item = Nothing
            destinationFolder = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init
    End Function
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim Folder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' A result from CommonTasks that is not Ok stops the phase before any Deleted Items
            ' entry is removed or any view is reset.
            result = proj.InitComplete.CommonTasks
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If

            'Ajouts des actions de bonnes finitions

            'Suppression des objets de test existants dans les elements supprimes
            Folder = CType(proj.ApplicationManager.Application.GetNamespace("MAPI"), Microsoft.Office.Interop.Outlook._NameSpace).GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems)
            ' Selects Deleted Items entries whose Subject equals the mail-3 subject from resources
            ' and whose sender name equals the fixed sender. Removing them here means that Test's
            ' Deleted Items check can only be met by a copy that arrives after this purge.
            Dim listItems As Microsoft.Office.Interop.Outlook.Items = CType(Folder.Items, Microsoft.Office.Interop.Outlook._Items).Restrict("[Subject]='" & proj.Resources.AuResources.GetStringValue("mail-3_property_subject") & "' AND [SenderName]='Marc VERDIER'")
            ' Walks the 1-based Items collection from Count down to 1 because each Delete shifts
            ' later entries down. With 3 matches it deletes indices 3, 2 and 1, whereas counting
            ' upward would skip entries once the indices moved.
            For Cnt As Integer = CType(listItems, Microsoft.Office.Interop.Outlook._Items).Count To 1 Step -1
                deleteObject(CType(listItems, Microsoft.Office.Interop.Outlook._Items)(Cnt))
            Next

            'On reinitialise les vues
            jalralorManager.applyFolderView("JALRALOR", CType(proj.ApplicationManager.Application.ActiveExplorer, Microsoft.Office.Interop.Outlook._Explorer).CurrentFolder, JalralorFolderManager.viewType.messageView, JalralorFolderManager.sort.byReceivedDate, True)

            ' Removes the working copies that Init placed in Paths.Workingfolder once the exercise
            ' is set up.
            common.emptyTheFolder(Paths.Workingfolder)

            result = proj.InitComplete.FinalTasks()
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If

        Catch wape As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch exp As Exception
            Dim wape As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            wape.ErrorNumber = enuExceptionNumber.AU7x6112_InitComplete_Error
            Trace.TraceError("Error : " & wape.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wape

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' Reached only when both CommonTasks and FinalTasks returned Ok.
        Return MyBase.InitComplete

    End Function
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim Folder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing, mail As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            result = proj.PreTest.CommonTasks
            ' As in PreInit, a ready state that is not Ok is passed up untouched and the remaining
            ' checks are skipped.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

            result = proj.PreTest.hasExplorer()
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

            ' Outlook is activated only after hasExplorer has confirmed an explorer is present.
            proj.ApplicationManager.Activate(False)

            Folder = jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)

            ' FolderExists judges the folder just looked up, so a missing or removed exercise
            ' folder stops the run before Test.
            result = proj.PreTest.FolderExists(Folder)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

            result = proj.PreTest.FinalTasks()

            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

        Catch wape As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch exp As Exception
            Dim wape As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)
            wape.ErrorNumber = enuExceptionNumber.AU7x6112_PreTest_Error
            Trace.TraceError("Error : " & wape.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wape

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function
    ''' <summary>
    ''' Scores the exercise through the ByRef result. Checks run in order A, D, C, B, and the first
    ''' one that fails sets the score to 0 with its resource message. Passing all four sets 100 with
    ''' HtmlWellDone. Every scoring path returns ReadyState Ok, so the outcome is carried only by
    ''' Score and Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim Folder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing, itemTagged As Object = Nothing, DeletedItemsFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim listItems As Microsoft.Office.Interop.Outlook.Items

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A fresh Result is assigned before any check, so whatever the caller passed in is
        ' discarded.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            Folder = jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)

            'on verifie que l'item n'est pas present dans le dossier
            itemTagged = jalralorManager.getObjectTaggedFromFolder("mail-3", Folder)
            ' If mail-3 is still tagged in the exercise folder, it was not removed. This check
            ' comes first, so an unremoved mail-3 gives response A even when other items are also
            ' missing.
            If Not (itemTagged Is Nothing) Then
                result.Score = 0
                result.Message = proj.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'on verifie que les autres items sont toujours presents dans le dossier
            For i As Integer = 1 To 8
                ' For i from 1 to 8 except 3, all seven other tagged items must remain. For
                ' example, a missing mail-5 gives score 0 with response D, so removing more than
                ' mail-3 fails even when mail-3 reached Deleted Items.
                If Not (i = 3) AndAlso jalralorManager.getObjectTaggedFromFolder("mail-" & i.ToString, Folder) Is Nothing Then
                    result.Score = 0
                    result.Message = proj.Resources.AuResources.GetStringValue("Html_Response_D")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            'Test 2 : on verifie si le mail est present dans les elements supprimes
            DeletedItemsFolder = CType(proj.ApplicationManager.Application.GetNamespace("MAPI"), Microsoft.Office.Interop.Outlook._NameSpace).GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems)
            ' Uses the same Subject and sender filter as InitComplete and TestComplete, so a match
            ' here arrived after InitComplete's purge.
            listItems = CType(DeletedItemsFolder.Items, Microsoft.Office.Interop.Outlook._Items).Restrict("[Subject]='" & proj.Resources.AuResources.GetStringValue("mail-3_property_subject") & "' AND [SenderName]='Marc VERDIER'")

            ' With no match in Deleted Items, for example when mail-3 was moved to another folder,
            ' the score is 0 with response C.
            If CType(listItems, Microsoft.Office.Interop.Outlook._Items).Count = 0 Then
                result.Score = 0
                result.Message = proj.Resources.AuResources.GetStringValue("Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Test : on verifie si on navigue bien dans le dossier des elements supprimes
            If CType(proj.ApplicationManager.Application.ActiveExplorer, Microsoft.Office.Interop.Outlook._Explorer).CurrentFolder.FolderPath.ToLower <> DeletedItemsFolder.FolderPath.ToLower Then
                ' The explorer's current folder path is compared with the Deleted Items path after
                ' ToLower on both, so case differences are ignored. The user must be viewing
                ' Deleted Items when Test runs, or response B is given.
                result.Score = 0
                result.Message = proj.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all four checks have passed.
            result.Score = 100
            result.Message = proj.Resources.AuResources.HtmlWellDone

        Catch wape As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch exp As Exception
            Dim wape As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exp)
            wape.ErrorNumber = enuExceptionNumber.AU7x6112_Test_Error
            Trace.TraceError("Error : " & wape.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wape

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        ' The success path also returns Ok, matching the early scoring returns.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim mail As Microsoft.Office.Interop.Outlook.MailItem = Nothing, DeletedItemsFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' When CommonTasks is not Ok, registry values are restored unless the state is
            ' ShowDialogAndWaitForManualAction. In that state they stay as PreInit saved them, and
            ' the result is returned with no cleanup.
            result = proj.TestComplete.CommonTasks
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    proj.TestComplete.RestoreRegistryValues(userParameters)
                End If

                Return result
            End If

            ' User parameters are restored first, outside the inner Try, so the Finally below
            ' covers only the Deleted Items cleanup and the view removal.
            proj.TestComplete.RestoreParamUser(userParameters)
            Try

            'suppression des objets de test  - Bonne finition 
            DeletedItemsFolder = CType(proj.ApplicationManager.Application.GetNamespace("MAPI"), Microsoft.Office.Interop.Outlook._NameSpace).GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems)
            ' Uses the same filter and reverse-index deletion as InitComplete, so no matching
            ' mail-3 copy is left in Deleted Items after the exercise.
            Dim listItems As Microsoft.Office.Interop.Outlook.Items = CType(DeletedItemsFolder.Items, Microsoft.Office.Interop.Outlook._Items).Restrict("[Subject]='" & proj.Resources.AuResources.GetStringValue("mail-3_property_subject") & "' AND [SenderName]='Marc VERDIER'")
            For i As Integer = CType(listItems, Microsoft.Office.Interop.Outlook._Items).Count To 1 Step -1
                deleteObject(CType(listItems, Microsoft.Office.Interop.Outlook._Items)(i))
            Next

            'On reinitialise les vues
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox))

            Finally
            ' The registry values are restored after the test items and the exercise view have
            ' been removed, and also when that clean-up throws.
            proj.TestComplete.RestoreRegistryValues(userParameters)
            End Try

            ' Runs only after the inner Try completes normally. An exception during cleanup still
            ' restores the registry through Finally but then skips FinalTasks and reaches the
            ' handlers below.
            proj.TestComplete.FinalTasks(Paths)

        Catch wape As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch exp As Exception
            Dim wape As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
            wape.ErrorNumber = enuExceptionNumber.AU7x6112_TestComplete_Error
            Trace.TraceError("Error : " & wape.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wape

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete

    End Function

    ''' <summary>
    ''' Calls Delete by late binding through reflection, so any item object that exposes a Delete
    ''' method can be passed without a cast to a specific Outlook type. Any exception is swallowed
    ''' and reported as False, otherwise True. The callers ignore this value, so a failed delete
    ''' leaves that entry in place and the loop moves on to the next lower index.
    ''' </summary>
    Private Function deleteObject(ByVal item As Object) As Boolean
        TraceHelp.DebutTrace("Common", "deleteObject")

        Try
            item.GetType.InvokeMember("Delete", Reflection.BindingFlags.InvokeMethod, Nothing, item, New Object() {})
        Catch ex As Exception
            TraceHelp.FinTrace("Common", "deleteObject")
            Return False
        End Try

        TraceHelp.FinTrace("Common", "deleteObject")
        Return True
    End Function

End Class
