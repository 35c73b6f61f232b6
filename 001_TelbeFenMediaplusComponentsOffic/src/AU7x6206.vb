' Runs an Outlook exercise through the assigned-unit phases and scores whether the user has built
' a mail rule that files matching messages into an inbox subfolder. Init copies a working file,
' creates the exercise folder and its items, and rebuilds the inbox subfolder named by the
' resource var_folder_name, keeping its EntryID. When the account is online, InitComplete removes
' rules that already match and records the names of the rules left; Test then scores 100 if at
' least one matching rule exists and 0 otherwise. TestComplete deletes rules missing from that
' record, deletes the folder found by its EntryID, and restores the user parameters and registry
' values saved in PreInit. The fields carry this state from phase to phase, so the phases must run
' in order on one instance.
#Region " Imports "
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports MsOffice = Microsoft.Office.Core
Imports MsOutlook = Microsoft.Office.Interop.Outlook

#End Region

''' <summary>
''' Every phase except Test returns the first non-Ok ReadyState from its helper steps, or calls the
''' base implementation once all steps pass. Every phase rethrows a WindowsApplicationException
''' unchanged and wraps any other exception with that phase's number from enuExceptionNumber.
''' </summary>
Friend Class AU7x6206
    Inherits AssignedUnitModel

#Region " Attributes "
    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit. TestComplete passes this same
    ''' instance to RestoreParamUser and RestoreRegistryValues, so it must live from PreInit until
    ''' TestComplete.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private jalralorManager As New Tools.JalralorFolderManager
    Private commonHelper As New Tools.Common
    Private dialogBoxHelper As New Tools.DialogBox
    ''' <summary>
    ''' Folder returned by createJalralorExerciseFolder in Init. Init uses it as the target for the
    ''' created items and as the folder it displays.
    ''' </summary>
    Private jalralorFolder As MsOutlook.MAPIFolder = Nothing
    ''' <summary>
    ''' EntryID of the var_folder_name inbox subfolder found or created in Init. TestComplete finds
    ''' the folder again by this ID rather than by name, so a rename by the user does not stop the
    ''' deletion.
    ''' </summary>
    Private initFolderId As String
    ''' <summary>
    ''' Rule names recorded in InitComplete. It stays Nothing when the account was offline at that
    ''' point, and TestComplete checks for that before it calls deleteRules.
    ''' </summary>
    Private listInitRules As List(Of String)
    ''' <summary>
    ''' Working value read by findInitRule. deleteRules sets it before each Exists call because a
    ''' Predicate(Of String) receives only the list item, not the name being looked for.
    ''' </summary>
    Private ruleName As String
#End Region

#Region " Property "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ' Accès au paths d'écriture dans le registry
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Get
            ' The cast throws InvalidCastException if the base Paths object is not this
            ' component's Paths type. Every Paths read in this class, such as SourceFilePath and
            ' Workingfolder, goes through it.
            Return CType(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            MyBase.Paths = Value
        End Set
    End Property

#End Region

#Region " Pre-Init "

    ''' <summary>
    ''' Pré-initialisation de l'AssignedUnit
    ''' <list type="bullet">
    ''' <item>initAU</item>
    ''' <item>IsValidApplication</item>
    ''' <item>IsDialogBoxClosed</item>
    ''' <item>SaveRegistryValues</item>
    ''' <item>CommonTasks</item>
    ''' <item>IsCorrectAccount</item>
    ''' <item>SaveParamUser</item>
    ''' <item>DisplayExplorer</item>
    ''' <item>FinalTasks</item>
    ''' </list>
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' The steps run in order, and the first ReadyState that is not Ok is returned as is.
        ' SaveRegistryValues, SaveParamUser and displayExplorer return no state, so only an
        ' exception stops the phase at those points.
        Try
            Dim readyState As AssignedUnit.ReadyState
            readyState = My.Component.PreInit.initAU(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            readyState = My.Component.PreInit.IsValidApplication()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            readyState = My.Component.PreInit.IsDialogBoxClosed()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            ' The registry values are captured into userParameters before CommonTasks and the
            ' later steps run. TestComplete restores them from this same object.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            readyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            readyState = My.Component.PreInit.isCorrectAccount()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            ' Stores the live connection mode on the nested ResourceManager, where HtmlQuery reads
            ' it. The cast assumes SetResource has already created pioResources as that nested
            ' type.
            CType(pioResources, ResourceManager).ConnectionType = commonHelper.getAccountConnectionMode()
            My.Component.PreInit.SaveParamUser(userParameters)

            'Outlook.displayed = true permet éviter la boite de dialogue du changement de dossier par défaut lors du premier lancement d'outlook
            commonHelper.displayExplorer(MsOutlook.OlDefaultFolders.olFolderInbox, MsOutlook.OlWindowState.olMaximized)

            readyState = My.Component.PreInit.FinalTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any exception other than WindowsApplicationException ends up here. It is traced and
            ' rethrown wrapped, with the PreInit error number, and the original is kept as the
            ' inner exception.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6206_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step returned Ok. The base class then supplies the final state
        ' of the phase.
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Initialisation de l'AssignedUnit
    ''' <list type="bullet">
    ''' <item>CommonTasks</item>
    ''' <item>FileSystem.FileCopy()</item>
    ''' <item>Create jalralor folder</item>
    ''' <item>Create jalralor items</item>
    ''' <item>Delete existing jalralor folder</item>
    ''' <item>Display current folder</item>
    ''' <item>FinalTasks()</item>  
    ''' </list>
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim myFolder As MsOutlook.MAPIFolder = Nothing
        Dim folderInfosVariable As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim pFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Try

            Dim readyState As AssignedUnit.ReadyState
            ' A non-Ok state from CommonTasks ends the phase before any file or folder is touched.
            readyState = My.Component.Init.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return readyState
            End If

            ' Builds a one-file copy job. The file File_SourceName_1 in Paths.SourceFilePath is
            ' copied as File_DestinationName_1 into Paths.Workingfolder.
            folderInfosVariable = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            folderInfosVariable.SourceFolder = Paths.SourceFilePath
            folderInfosVariable.DestinationFolder = Paths.Workingfolder
            pFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), _
                                                      My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInfosVariable.FileInfosList.Add(pFileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfosVariable, False)

            'creation of the JALRALOR folder and items
            jalralorFolder = jalralorManager.createJalralorExerciseFolder(MsOutlook.OlDefaultFolders.olFolderInbox)
            ' The exercise items are created inside the folder returned just above.
            jalralorManager.createJalralorItems(jalralorFolder, Paths)

            'removing all the JALRALOR existing folder in the inbox
            For Each myFolder In My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderInbox).Folders
                If myFolder.Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_folder_name").ToLower Then
                    jalralorManager.deleteCompleteFolder(myFolder)
                End If
            Next

            'creating the JALRALOR1 folder into the inbox
            Dim folderExists As Boolean = False
            ' Scans the inbox again after the deletions. If a folder still matches, the loop stops
            ' with myFolder on it, and that folder is reused instead of a second one being added.
            For Each myFolder In My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderInbox).Folders
                If myFolder.Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_folder_name").ToLower Then
                    folderExists = True
                    Exit For
                End If
            Next
            ' When nothing matched, myFolder still holds the last subfolder scanned, or Nothing
            ' for an empty inbox. It must be replaced by the new folder before its EntryID is
            ' read.
            If Not folderExists Then
                myFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderInbox).Folders.Add(My.Component.Resources.AuResources.GetStringValue("var_folder_name"))
            End If

            ' Kept for TestComplete, which deletes the folder through GetFolderFromID with this
            ' value.
            initFolderId = myFolder.EntryID

            ' InitComplete applies its view to the active explorer's current folder, not to a
            ' stored folder reference.
            commonHelper.displayFolder(jalralorFolder)

            'FinalTasks
            My.Component.Init.FinalTasks()

        Catch ex2 As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6206_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' Only the local copy-job objects are released here. The folder and ID fields stay set
            ' for the later phases.
            folderInfosVariable = Nothing
            pFileInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region " Init-Complete "

    ''' <summary>
    ''' Initialisation complémentaire de l'AssignedUnit
    ''' <list type="bullet">
    ''' <item>applyFolderView</item>
    ''' <item>CommonTasks</item>
    ''' <item>AccountConnectionMode</item>
    ''' <item>Display current folder</item>
    ''' <item>FinalTasks</item>
    ''' </list>
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim commandBarButton As MsOffice.CommandBarControl = Nothing

        Dim rules As New List(Of MsOutlook.Rule)

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            Dim readyState As AssignedUnit.ReadyState
            readyState = My.Component.InitComplete.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If

            ' Applies the view named JALRALOR, as a message view sorted by received date, to
            ' whatever folder the active explorer currently shows.
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, Tools.JalralorFolderManager.viewType.messageView, Tools.JalralorFolderManager.sort.byReceivedDate, True)
            ' Empties Paths.Workingfolder, the folder Init copied the working file into.
            commonHelper.emptyTheFolder(Paths.Workingfolder)

            'Récupère la liste des règles au démarrage d'Outlook
            listInitRules = Nothing
            ' The connection mode is read live from the account here, not from the
            ' ResourceManager.
            If commonHelper.getAccountConnectionMode = Tools.Common.enuConnectionType.OnLine Then
                listInitRules = New List(Of String)
                ' Rules that already pass isJALRALORRule are removed first, so Test cannot pass on
                ' a rule that existed before the exercise. The names recorded next are those of
                ' the rules left after this removal.
                deleteJALRALORRules(My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRules)
                For Each rule As MsOutlook.Rule In My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRules
                    ' Only names are recorded, and deleteRules later removes every rule whose
                    ' name is missing from this list. When the account is offline, there is no
                    ' list and no rule is removed.
                    listInitRules.Add(rule.Name)
                Next
            End If

            'Finaltasks
            readyState = My.Component.InitComplete.FinalTasks()
            ' A non-Ok state from FinalTasks is returned instead of the base InitComplete result.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If

        Catch ex2 As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6206_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        Finally
            commandBarButton = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region " Pre-Test "

    ''' <summary>
    ''' Pré-test de l'AssignedUnit
    ''' <list type="bullet">
    ''' <item>CommonTasks</item>
    ''' <item>hasExplorer</item>
    ''' <item>getAccountType</item>
    ''' <item>activate</item>
    ''' <item>FinalTasks</item>
    ''' </list>
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim jalralorMyFolder As MsOutlook.MAPIFolder = Nothing
        Dim myFolder As MsOutlook.MAPIFolder = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim readyState As AssignedUnit.ReadyState
            readyState = My.Component.PreTest.CommonTasks()
            ' A non-Ok state from CommonTasks or hasExplorer ends the phase before Outlook is
            ' activated.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            readyState = My.Component.PreTest.hasExplorer()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            ''activate the application
            My.Component.ApplicationManager.Activate(False)

            ' Looks up the var_folder_name subfolder of the inbox. FolderExists decides, from the
            ' folder returned, whether the phase goes on.
            Dim folder As MsOutlook.MAPIFolder = commonHelper.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderInbox), My.Component.Resources.AuResources.GetStringValue("var_folder_name"))
            readyState = My.Component.PreTest.FolderExists(folder)
            ' Once the folder check passes, the connection mode is refreshed on the
            ' ResourceManager. Test reads this stored value and does not query the account again.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            'load account connection mode
            CType(pioResources, ResourceManager).ConnectionType = commonHelper.getAccountConnectionMode()

            'Finaltasks
            readyState = My.Component.PreTest.FinalTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

        Catch ex2 As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6206_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' Test de l'AssignedUnit
    ''' <list type="bullet">
    ''' <item>getAccountType</item>
    ''' <item>isJALRALORRule</item>
    ''' </list>
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is always replaced with a new Result, even if an exception follows.
        result = New Result

        Try
            Dim jalralorRulesList As New List(Of MsOutlook.Rule)
            ' Offline: the score is 0, the not-connected message is set, and Ok is returned
            ' without any rule being inspected.
            If CType(pioResources, ResourceManager).ConnectionType = Tools.Common.enuConnectionType.OffLine Then
                result.Score = 0
                result.Message = pioResources.GetStringValue("Html_Response_A_NotConnection")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Online: counts the rules that pass isJALRALORRule. The score is all or nothing:
                ' one matching rule and three matching rules both give 100, and none gives 0.
                jalralorRulesList = getListJALRALORRules(My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRules)
                If jalralorRulesList.Count = 0 Then
                    result.Score = 0
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex2 As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6206_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' Every outcome that does not throw returns Ok. The score, not the state, carries pass or
        ' fail, and the base Test is not called.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " Test-Complete "

    ''' <summary>
    ''' Test complémentaire de l'AssignedUnit
    ''' <list type="bullet">
    ''' <item>CommonTasks</item>
    ''' <item>getAccountConnectionMode</item>
    ''' <item>deleteRules</item>
    ''' <item>getFolderFromID</item>
    ''' <item>RestoreParamUser</item>
    ''' <item>deleteJalralorView</item>
    ''' <item>RestoreRegistryValues</item>
    ''' <item>FinalTasks</item>
    ''' </list>
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' For the ShowDialogAndWaitForManualAction state the registry is left as it is.
                ' Any other non-Ok state restores the registry before returning, without deleting
                ' any rules or the folder.
                If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return readyState
            End If

            'Delete rules
            If commonHelper.getAccountConnectionMode() = Tools.Common.enuConnectionType.OnLine AndAlso listInitRules IsNot Nothing Then
                ' Runs only if the account is online now and a rule list was recorded in
                ' InitComplete. Otherwise every rule stays in place.
                deleteRules()
            End If
            'delete the folder
            Dim myFolder As MsOutlook.MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetFolderFromID(initFolderId)
            ' GetFolderFromID uses the EntryID kept in Init, so the folder is reached even if the
            ' user renamed it.
            If Not (myFolder Is Nothing) Then
                Try
                    ' Errors from the rename or the delete are swallowed, so the restore steps
                    ' below still run.
                    myFolder.Name = "JALRALOR1"
                    jalralorManager.deleteCompleteFolder(myFolder)
                Catch ex As Exception
                    'If folder JALRALOR1 doesn't exist
                End Try
            End If
            'rétablir vue Outlook
            My.Component.TestComplete.RestoreParamUser(userParameters)
            ' The view is removed from the exercise folder, which is fetched again here rather
            ' than taken from the jalralorFolder field. The registry restore and FinalTasks follow
            ' this step.
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(MsOutlook.OlDefaultFolders.olFolderInbox))
            'rétablir base registry
            My.Component.TestComplete.RestoreRegistryValues(userParameters)
            'final tasks
            My.Component.TestComplete.FinalTasks(Paths)

        Catch ex2 As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6206_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Private "

    ''' <summary>
    ''' deleteJALRALORRules
    '''   Supprime les règles JALRALOR
    ''' </summary>
    ''' <param name="rules"></param>
    ''' <remarks></remarks>
    Private Sub deleteJALRALORRules(ByVal rules As MsOutlook.Rules)
        ' Any exception is swallowed, so a failed removal never stops InitComplete.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "deleteJALRALORRules")
        Try
            ' Removes each match by name and saves after every removal; Save(False) skips the
            ' progress display. An exception ends the loop quietly, and the later matches are left
            ' in place.
            Dim jalralorRulesList As List(Of MsOutlook.Rule) = getListJALRALORRules(rules)
            For Each rule As MsOutlook.Rule In jalralorRulesList
                rules.Remove(rule.Name)
                rules.Save(False)
            Next
        Catch ex As Exception

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "deleteJALRALORRules")
    End Sub

    ''' <summary>
    ''' getListJALRALORRules
    '''      Renvoie la liste des règles Outlook de l'exercice
    ''' </summary>
    ''' <param name="Rules"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getListJALRALORRules(ByVal Rules As MsOutlook.Rules) As List(Of MsOutlook.Rule)

        Dim listRules As New List(Of MsOutlook.Rule)
        Dim rule As MsOutlook.Rule = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "getListJALRALORRules")

        Try
            ' Collects the rules for which isJALRALORRule is true. On an exception the rules
            ' gathered so far are returned, so a failure during the scan gives a shorter list,
            ' possibly empty, which Test scores as 0.
            For Each rule In Rules
                If isJALRALORRule(rule) Then
                    listRules.Add(rule)
                End If
            Next
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getListJALRALORRules")
            Return listRules
        Catch ex As Exception
            Return listRules
        End Try

    End Function

    ''' <summary>
    ''' isJALRALORRule
    '''   Est une règle Outlook de l'exercice
    ''' </summary>
    ''' <param name="rule"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function isJALRALORRule(ByVal rule As MsOutlook.Rule) As Boolean

        Dim temSubject As Boolean = False
        Dim temBody As Boolean = False
        Dim temSubjectOrBody As Boolean = False

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isJALRALORRule")

        Try
            'verif action et condition sur le dossier JALRALOR
            If Not (rule.Actions.MoveToFolder.Folder Is Nothing) Then
                If rule.Actions.MoveToFolder.Folder.Name = My.Component.Resources.AuResources.GetStringValue("var_folder_name") Then
                    ' For each of the three conditions, only the first text entry is compared with
                    ' var_searchcriteria, ignoring case. Any further entries are ignored.
                    If Not (rule.Conditions.Subject.Text Is Nothing) Then
                        If CType(rule.Conditions.Subject.Text, String()).Length > 0 Then
                            If CType(rule.Conditions.Subject.Text, String())(0).ToLower = My.Component.Resources.AuResources.GetStringValue("var_searchcriteria").ToLower Then
                                temSubject = True
                            End If
                        End If
                    End If
                    If Not (rule.Conditions.Body.Text Is Nothing) Then
                        If CType(rule.Conditions.Body.Text, String()).Length > 0 Then
                            If CType(rule.Conditions.Body.Text, String())(0).ToLower = My.Component.Resources.AuResources.GetStringValue("var_searchcriteria").ToLower Then
                                temBody = True
                            End If
                        End If
                    End If
                    If Not (rule.Conditions.BodyOrSubject.Text Is Nothing) Then
                        If CType(rule.Conditions.BodyOrSubject.Text, String()).Length > 0 Then
                            If CType(rule.Conditions.BodyOrSubject.Text, String())(0).ToLower = My.Component.Resources.AuResources.GetStringValue("var_searchcriteria").ToLower Then
                                temSubjectOrBody = True
                            End If
                        End If
                    End If
                End If
            End If

            'Si la personne a utilisé un autre format
            If (temBody And Not temSubject) Or temSubjectOrBody Then
                ' Accepted when the body matches and the subject does not, or when the
                ' body-or-subject condition matches. For example, a subject-only match gives
                ' (False And True) Or False = False, a subject and body match gives False, and a
                ' body-only match gives True.
                Return True
            End If

            Return False

        Catch ex As Exception
            ' Any exception while reading the rule's actions or conditions counts as not matching.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' deleteRules
    '''      Supprimer les règles créées lors de l'exercice 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub deleteRules()
        'retrieve rules list 
        Dim newRulesList As New List(Of String)
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "deleteRules")
        Try
            ' Names are copied into newRulesList first, so each removal happens outside the
            ' enumeration of the rules collection.
            Dim rules As MsOutlook.Rules = My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRules()
            For Each rule As MsOutlook.Rule In rules
                newRulesList.Add(rule.Name)
            Next
            For Each newRuleName As String In newRulesList
                ruleName = newRuleName
                ' Rules are matched to the InitComplete snapshot by exact name. A new rule
                ' given the same name as an existing rule is kept, and an existing rule
                ' renamed during the exercise is removed. The caller runs this only when
                ' InitComplete took the snapshot online.
                If Not listInitRules.Exists(AddressOf findInitRule) Then
                    ' For example, with recorded names A and B and current names A, B and C, only
                    ' C fails Exists, so only C is removed and then saved.
                    rules.Remove(ruleName)
                    rules.Save(False)
                End If
            Next
        Catch ex As Exception
            ''If no rules
        End Try
        ' Also reached after an exception, which ends the removals early and keeps the rules not
        ' yet handled.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "deleteRules")
    End Sub

    ''' <summary>
    ''' findInitRule
    ''' </summary>
    ''' <param name="pisNameRule"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function findInitRule(ByVal pisNameRule As String) As Boolean
        ' Predicate for List.Exists. It is true when the list item equals the ruleName field set
        ' by deleteRules, compared with = and no ToLower.
        If pisNameRule = ruleName Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region " Public "

    ''' <summary>
    ''' Méthode SetResource qui permet de créer le gestionnaire de resources 
    ''' </summary>
    ''' <param name="resourceAssembly">Assembly contenant les resources nécessaires</param>
    ''' <remarks></remarks>
    Public Overrides Sub SetResource(ByVal resourceAssembly As System.Reflection.Assembly)
        ' The manager is keyed by this class's type name. PreInit, PreTest and Test cast
        ' pioResources to the nested ResourceManager, so this must have run before them.
        pioResources = New ResourceManager(Me.GetType.Name, resourceAssembly)
    End Sub

#End Region

#Region "Enumérations"

    ''' <summary>
    ''' Numéros d'erreur de l'AssignedUnit
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' One number per phase, consecutive from PreInit to TestComplete. Each is attached to the
        ''' wrapped exception that its phase throws.
        ''' </summary>
        AU7x6206_PreInit_Error = 42506620
        AU7x6206_Init_Error = 42506621
        AU7x6206_InitComplete_Error = 42506622
        AU7x6206_PreTest_Error = 42506623
        AU7x6206_Test_Error = 42506624
        AU7x6206_TestComplete_Error = 42506625
    End Enum

#End Region

#Region " Classe imbriquées "
    ''' <summary>
    ''' Classe implémentant la classe de gestion des resources du composant
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ResourceManager : Inherits TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager

#Region " Variables d'instance "
        ''' <summary>
        ''' Type de connexion
        ''' </summary>
        ''' <remarks></remarks>
        Private eConnectionType As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.Common.enuConnectionType
#End Region

#Region " Construtors / Destructor "

        ''' <summary>
        ''' Constructeur du gestionnaire de resources
        ''' </summary>
        ''' <param name="typeName">Nom du type</param>
        ''' <param name="resourceAssembly">Assembly contenant les resources</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)
            ' Keeps the base manager's lookup as is and only adds the connection mode that
            ' HtmlQuery depends on.
            MyBase.New(typeName, resourceAssembly)
        End Sub

#End Region

#Region " Properties Overridable "

        Public Overrides ReadOnly Property HtmlQuery() As String
            Get
                ' Chooses the query text from the stored ConnectionType: Html_Query_NotConnection
                ' when it is OffLine, and Html_Query for any other value.
                If ConnectionType = Tools.Common.enuConnectionType.OffLine Then
                    Return GetStringValue("Html_Query_NotConnection")
                Else
                    Return GetStringValue("Html_Query")
                End If
            End Get
        End Property

#End Region

#Region " Properties "

        ''' <summary>
        ''' Type de connexion Online / OffLine
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ConnectionType() As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.Common.enuConnectionType
            Get
                ' Set by PreInit and again by PreTest from getAccountConnectionMode. Test and
                ' HtmlQuery read this stored value.
                Return eConnectionType
            End Get
            Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.Common.enuConnectionType)
                eConnectionType = Value
            End Set
        End Property
#End Region

    End Class

#End Region

End Class
