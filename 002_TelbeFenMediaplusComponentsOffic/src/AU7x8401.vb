' An Outlook exercise unit that seeds a mailbox scenario, grades what the user did, and then
' restores the mailbox and registry. The framework calls PreInit, Init, InitComplete, PreTest,
' Test and TestComplete in turn. Each phase stops early and returns any ReadyState that is not Ok;
' otherwise it ends by calling the base implementation. Fields carry state between the phases:
' saved user parameters, the Deleted Items folder, and the sender filter. Each phase passes on a
' WindowsApplicationException unchanged and wraps any other exception with that phase's error
' number.
Imports Microsoft.Office.Interop.Outlook
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common

Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
''' <summary>
''' One exercise unit. Init creates a named Inbox subfolder and its items, and Test then scores the
''' mailbox state from that folder and from Deleted Items.
''' </summary>
Friend Class AU7x8401
    Inherits AssignedUnitModel

#Region "private type(s)"
    ''' <summary>
    ''' Error numbers that each phase's Catch block attaches to the wrapped exception, one per
    ''' phase.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x8401_PreInit_Error = 74541969
        AU7x8401_Init_Error = 74541970
        AU7x8401_InitComplete_Error = 74541971
        AU7x8401_PreTest_Error = 74541972
        AU7x8401_Test_Error = 74541973
        AU7x8401_TestComplete_Error = 74541974
    End Enum
#End Region

#Region "private member(s)"
    ''' <summary>
    ''' Filled by PreInit (SaveRegistryValues, SaveParamUser) and read back by TestComplete
    ''' (RestoreRegistryValues, RestoreParamUser), so the same instance must run both phases.
    ''' </summary>
    Private userParameters As New UserParameters
    Private jalralorManager As New JalralorFolderManager
    Private common As New Tools.Common
    Private dialogBox As New DialogBox

    ''' <summary>
    ''' Set in Init and again in Test. TestComplete uses it without fetching it again, so at least
    ''' one of those phases must have run first.
    ''' </summary>
    Private folderDelete As MAPIFolder = Nothing
    Private folderTechnimart As MAPIFolder = Nothing
    ''' <summary>
    ''' Holds a Restrict filter on a fixed sender name, set in Init and TestComplete. Test reuses
    ''' whatever value Init left here.
    ''' </summary>
    Private filterMail As String = String.Empty
    ''' <summary>
    ''' Result of the latest Restrict on Deleted Items. Each use fetches it again rather than
    ''' trusting an earlier result.
    ''' </summary>
    Private listMailDeleted As Items
    Private mailDeleted As MailItem = Nothing
    Private registry As New Tools.Registry

#End Region

#Region "Properties"
    'Surcharge de Paths
    Protected Overloads Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths
        Get
            ' Returns the base Paths as the Outlook component's Paths type. DirectCast throws
            ' InvalidCastException if the base holds a different type.
            Return DirectCast(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property


#End Region

#Region "public method(s)"


    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Runs the preparation checks in a fixed order: resources, application validity, no open
    ''' dialog, saving registry values, the common tasks (which receive the process name and Paths),
    ''' then the account check. After that it saves user parameters, opens a maximized Inbox
    ''' explorer, and runs the final tasks.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim myReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            'Instancier les objets 
            myReadyState = My.Component.PreInit.initAU(Me.Resources)
            ' Each step returns its ReadyState unchanged when it is not Ok, so later steps never
            ' run after an earlier check fails.
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

            myReadyState = My.Component.PreInit.IsValidApplication
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

            myReadyState = My.Component.PreInit.IsDialogBoxClosed()
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

            'sauvegarde des valeurs
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Tasks Common, on lance la fermeture de outlook, etc..
            myReadyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Me.Paths)
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

            ' The account is checked only after CommonTasks, so a failure here returns after the
            ' registry values have already been saved.
            myReadyState = My.Component.PreInit.isCorrectAccount
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

            'Vider l'historique de l'ordre des paramétres des messages
            My.Component.PreInit.SaveParamUser(userParameters)

            'On ouvre l'applicaion Outlook & on vérifie si cela fonctionne 
            common.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)

            'Tasks Final
            myReadyState = My.Component.PreInit.FinalTasks()
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            ' Any exception that is not already a WindowsApplicationException is wrapped with the
            ' class name and the PreInit error number, logged, and thrown.
            Dim newEx As New Exceptions.WindowsApplicationException(
                                    "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8401_PreInit_Error

            Trace.TraceError("Error : " & newEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try
        Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step returned Ok.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Builds the exercise. It cleans directories, removes earlier exercise folders and matching
    ''' mail in Deleted Items, rebuilds the named Inbox folder, creates the items, and clears the
    ''' move-folder MRU registry values.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim folderDestination As MAPIFolder = Nothing

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Dim myReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            'Tasks Common
            myReadyState = My.Component.Init.CommonTasks()
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return myReadyState
            End If

            '======================================================================
            'Ajout des répertoires et sous-répertoires
            Dim jalralorFolderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            jalralorFolderInfos.SourceFolder = Me.Paths.SourceFilePath()
            jalralorFolderInfos.DestinationFolder = Me.Paths.Workingfolder

            '======================================================================
            'JalralorCleanDirectories
            jalralorManager.cleanDirectories()

            ' Cached in the field for use later by Test and TestComplete.
            folderDelete = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems)
            Call jalralorManager.deleteJalralorExerciceFolders(OlDefaultFolders.olFolderInbox)

            ' The same filter is used later by Test to detect mail from this sender in Deleted
            ' Items.
            filterMail = "[SenderName] = 'Paul MARTIN'"
            listMailDeleted = folderDelete.Items.Restrict(filterMail)
            ' Deletes from the last index down to 1 because Items is 1-based and shifts after each
            ' delete. With 3 matches, the loop deletes items 3, 2, 1; going upward would skip an
            ' item.
            For i As Integer = listMailDeleted.Count To 1 Step -1
                listMailDeleted.Item(i).delete()
            Next

            'création des dossiers
            folderDestination = common.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox), Resources.GetStringValue("var_folder_name"))

            ' Removes a folder left over from an earlier run so the exercise starts from a freshly
            ' added, empty folder.
            If folderDestination IsNot Nothing Then
                Call jalralorManager.deleteCompleteFolder(folderDestination)
            End If

            ' The folder is looked up again right after Add, so folderDestination refers to the
            ' newly created folder.
            Call My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox).Folders.Add(Resources.GetStringValue("var_folder_name"))
            folderDestination = common.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox), Resources.GetStringValue("var_folder_name"))

            'création des mails
            If folderDestination Is Nothing Then
                ' Adds the folder a second time only when the lookup after the first Add found
                ' nothing.
                Call My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox).Folders.Add(Resources.GetStringValue("var_folder_name"))
            End If
            ' Creates the items using the Deleted Items folder and the component Paths.
            Call jalralorManager.createJalralorItems(folderDelete, Me.Paths)

            ' Clears the move-folder MRU entries under the MRU registry key, which Tools.Registry
            ' returns.
            registry.deleteMruValues(registry.getMruRegKey, Tools.Registry.eMruType.moveFolderMRU)
            '======================================================================
            'Tasks Final
            common.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)
            ' Init ignores the result of FinalTasks and goes on to the base Init whatever it
            ' returns.
            My.Component.Init.FinalTasks()

        Catch ex As Exceptions.WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim newEx As New Exceptions.WindowsApplicationException(
                                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8401_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally

        End Try
        Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Selects the exercise folder in the active explorer so the user starts in it. FinalTasks is
    ''' called with False.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim folder As MAPIFolder = Nothing

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim myReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            'Tasks Common
            myReadyState = My.Component.InitComplete.CommonTasks()
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return myReadyState
            End If

            ' Finds the folder by the var_folder_name resource under the Inbox, the same lookup
            ' Init uses.
            folder = common.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox), Resources.GetStringValue("var_folder_name"))
            My.Component.ApplicationManager.Application.ActiveExplorer().SelectFolder(folder)

            'Tasks Final
            myReadyState = My.Component.InitComplete.FinalTasks(False)
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return myReadyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim newEx As New Exceptions.WindowsApplicationException(
                                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8401_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        Finally
            ' Drops the local folder reference on every exit path, including exceptions.
            folder = Nothing
        End Try
        Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Checks before grading: the common tasks, that an explorer exists, that after activation the
    ''' active explorer shows mail items, that the exercise folder exists, and then the final tasks.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim myReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' TASKS COMMON
            myReadyState = My.Component.PreTest.CommonTasks()
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

            ' TASKS SPECIFIQUES
            myReadyState = My.Component.PreTest.hasExplorer()
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

            ' Activation happens after hasExplorer succeeds, so ActiveExplorer in the next check
            ' refers to an explorer that exists.
            My.Component.ApplicationManager.Activate(False)

            myReadyState = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer(), OlItemType.olMailItem)
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

            'On vérifie l'existence du dossier
            myReadyState = My.Component.PreTest.FolderExists(common.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox), Resources.GetStringValue("var_folder_name")))
            ' FolderExists is given the result of the folder lookup directly, and it decides the
            ' outcome when the user has removed or renamed the folder.
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

            ' TASKS FINALES
            myReadyState = My.Component.PreTest.FinalTasks()
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim newEx As New Exceptions.WindowsApplicationException(
                                    "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8401_PreTest_Error

            Trace.TraceError("Error : " & newEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try
        Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the mailbox state. A missing item tagged mail-3 in the exercise folder gives 0 with
    ''' the SRF message. Otherwise, any mail from the filtered sender in Deleted Items gives 0 with
    ''' the A message. Otherwise the score is 100 with the well-done message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A new Result is assigned before the Try, so the caller always gets an object, even on
        ' early returns.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            ' The folders are fetched again here because the user may have changed the mailbox
            ' since Init.
            folderDelete = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems)
            folderTechnimart = common.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox), Resources.GetStringValue("var_folder_name"))
            ' Uses the filterMail value set by Init in this same instance.
            listMailDeleted = folderDelete.Items.Restrict(filterMail)

            mailDeleted = Nothing
            ' Only the first match is kept. Its presence alone decides the second failure case.
            If listMailDeleted.Count <> 0 Then
                mailDeleted = listMailDeleted.Item(1)
            End If

            ' This check comes first, so a missing mail-3 item gives the SRF message even when
            ' matching mail is also in Deleted Items.
            If CType(jalralorManager.getObjectTaggedFromFolder("mail-3", folderTechnimart), MailItem) Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when mail-3 exists. For example, mail-3 present and one matching mail
            ' in Deleted Items gives score 0 with the A message.
            If mailDeleted IsNot Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full score only when mail-3 is in the exercise folder and no mail from the filtered
            ' sender is in Deleted Items.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim newEx As New Exceptions.WindowsApplicationException(
                                    "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8401_Test_Error

            Trace.TraceError("Error : " & newEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        End Try
        Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after grading. It restores the user parameters, deletes the filtered mail from
    ''' Deleted Items and the exercise folder, restores the registry values, and runs the final
    ''' tasks with Paths.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim readystate As Client.Plugin.Base.AssignedUnit.ReadyState
            'Tasks Common
            readystate = My.Component.TestComplete.CommonTasks()
            If readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Registry values are restored before returning on any non-Ok state except
                ' ShowDialogAndWaitForManualAction, which returns without restoring them.
                If readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If

                Return readystate
            End If

            '-------------------------------------------------------------------------------------------
            'On restaure l'ordre par defaut du paramétrage utilisateur
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'Supprimer les mails du courrier supprimé
            filterMail = "[SenderName] = 'Paul MARTIN'"
            ' Uses the folderDelete cached by Init or Test, not a fresh lookup.
            listMailDeleted = folderDelete.Items.Restrict(filterMail)
            For Each deletedItem As Object In listMailDeleted
                CType(deletedItem, MailItem).Delete()
            Next

            ' The same deletion runs again with a fresh Restrict. The first pass deletes from the
            ' collection it is enumerating, so this second pass removes any matches left behind.
            listMailDeleted = folderDelete.Items.Restrict(filterMail)
            For Each deletedItem As Object In listMailDeleted
                CType(deletedItem, MailItem).Delete()
            Next

            'Supprimer les mails du dossier JALRALOR_TECHNIMART
            folderTechnimart = common.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox), Resources.GetStringValue("var_folder_name"))

            ' Deletes the exercise folder only if it still exists, so a folder the user already
            ' removed does not cause an error.
            If folderTechnimart IsNot Nothing Then
                Call jalralorManager.deleteCompleteFolder(folderTechnimart)
            End If

            ' Restored after the mailbox cleanup and before FinalTasks, which receives Paths.
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            'Tasks Final
            readystate = My.Component.TestComplete.FinalTasks(Me.Paths)

            If readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readystate
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim newEx As New Exceptions.WindowsApplicationException(
                                    "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8401_TestComplete_Error

            Trace.TraceError("Error : " & newEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when CommonTasks and FinalTasks both returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
