' Runs one Outlook exercise through the host's phase sequence. PreInit checks the environment and
' saves user and registry settings. Init copies the exercise file, builds an exercise folder and
' adds an inbox subfolder, and InitComplete adds a receive rule that moves mail into that
' subfolder. PreTest confirms both exist, Test scores 100 only when the rule is no longer enabled,
' and TestComplete removes the folder and rule and restores the saved settings. The phases share
' instance fields, so they must run in order on one instance: Init fills the folder fields, and
' PreTest stores the connection mode that Test reads.
Imports System.Linq
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools

''' <summary>
''' Overrides each phase of AssignedUnitModel; a phase that ends normally returns the base
''' implementation's state, except Test, which builds its own Ok state.
''' </summary>
Friend Class AU7x6207
    Inherits TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.AssignedUnitModel
#Region "Constructor"
    Public Sub New()
    End Sub
#End Region

#Region "Exceptions"
    ''' <summary>
    ''' Each phase's generic catch stamps wrapped exceptions with its own member of this enum, so
    ''' the number identifies the phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x6207_PreInit_Error = 42506626
        AU7x6207_Init_Error = 42506627
        AU7x6207_InitComplete_Error = 42506628
        AU7x6207_PreTest_Error = 42506629
        AU7x6207_Test_Error = 42506630
        AU7x6207_TestComplete_Error = 42506631
    End Enum
#End Region

#Region "Protected Attributes"

    ''' <summary>
    ''' Filled by the save calls in PreInit and read back by the restore calls in TestComplete; both
    ''' must see this same object, so replacing it between phases would lose what was saved.
    ''' </summary>
    Private userParams As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.UserParameters
    Private jalralorManager As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.JalralorFolderManager
    Private commonTools As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.Common
    Private welcomeDialogBox As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.DialogBox
    ''' <summary>
    ''' State carried between the phases of one instance: Init sets jalralorFolder,
    ''' initTargetFolder and initFolderId, and InitComplete and TestComplete read them.
    ''' </summary>
    Private jalralorFolder As OutlookInterop.MAPIFolder = Nothing
    Private initFolderId As String
    Private initTargetFolder As OutlookInterop.MAPIFolder = Nothing
#End Region

#Region "Public Properties"


    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Re-exposes the base Paths as Component.Paths so SourceFilePath and Workingfolder can be
    ''' read; CType throws InvalidCastException if the base holds a Paths object of an unrelated
    ''' type.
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

#Region "Public Methods"
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Runs the checks in order and stops at the first one whose state is not Ok, handing that
        ' state to the host, so saving settings and showing the explorer happen only after every
        ' earlier check has passed.
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            Dim ret As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Initialisation de l'AU
            ret = My.Component.PreInit.initAU(Resources) : If ret.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ret

            ' Vérify if application is correctly installed 
            ret = My.Component.PreInit.IsValidApplication() : If ret.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ret

            ' Vérifie si la bote de dialogue de binvenue est fermée
            ret = My.Component.PreInit.IsDialogBoxClosed() : If ret.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ret

            ' Save Register values
            My.Component.PreInit.SaveRegistryValues(userParams)

            ' Tâches récurrentes...
            ret = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths) : If ret.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ret

            ret = My.Component.PreInit.isCorrectAccount() : If ret.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ret
            ' Stores the connection mode on the resource manager so HtmlQuery can choose the
            ' offline wording; PreTest refreshes this value later.
            DirectCast(Me.pioResources, ResourceManager).ConnectionType = commonTools.getAccountConnectionMode()

            'Sauvegarde des parametres utilisateur
            My.Component.PreInit.SaveParamUser(userParams)

            ' Force la vue de l'Explorer Microsoft Outlook
            commonTools.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderInbox, OutlookInterop.OlWindowState.olMaximized)

            ' Tâches finales....
            ret = My.Component.PreInit.FinalTasks : If ret.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return ret
            End If
        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim nex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString, ex)
            nex.ErrorNumber = enuExceptionNumber.AU7x6207_PreInit_Error
            Trace.TraceError("Error : " + nex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw nex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Builds the exercise environment: copies the file, creates the exercise folder and its
        ' items, clears leftovers from earlier runs, then adds the empty inbox subfolder whose
        ' reference and ID InitComplete and TestComplete depend on.
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim sourceFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim copyFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim tempFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Try
            Dim ret As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tâches recurrentes...  
            ret = My.Component.Init.CommonTasks : If ret.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Return ret
            End If

            ' Installation du fichier
            copyFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' A single file is copied from SourceFilePath into Workingfolder, with source and
            ' destination names read from resources; InitComplete later empties Workingfolder
            ' again.
            copyFolderInfos.SourceFolder = Paths.SourceFilePath
            copyFolderInfos.DestinationFolder = Paths.Workingfolder
            sourceFileInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            copyFolderInfos.FileInfosList.Add(sourceFileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(copyFolderInfos, False)

            ' Creation de l'JALRALOR Exercise folder
            jalralorFolder = jalralorManager.createJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderInbox)

            ' Création des items du répertoire temporaire Jalralor
            jalralorManager.createJalralorItems(jalralorFolder, Paths)

            ' Delete old jalralor folder in inbox
            For Each folder As OutlookInterop.MAPIFolder In My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox).Folders.Cast(Of OutlookInterop.MAPIFolder)().ToList()
                ' Removes folders left by an earlier run before the Add below creates the
                ' folder again. A folder is removed if it matches var_folder_name ignoring
                ' case, or is named "JALRALOR1" with exact case, which is the name
                ' TestComplete gives the folder before deleting it.
                If (folder.Name.ToLower() = My.Component.Resources.AuResources.GetStringValue("var_folder_name").ToLower() Or folder.Name = "JALRALOR1") Then
                    ' The loop walks a list copied from the inbox's Folders collection by ToList,
                    ' so deleting a folder here does not change the collection being enumerated.
                    jalralorManager.deleteCompleteFolder(folder)
                End If
            Next

            ' creation du dossier de reception de la procedure
            initTargetFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox).Folders.Add(My.Component.Resources.AuResources.GetStringValue("var_folder_name"))
            ' TestComplete finds the folder again through GetFolderFromID with this EntryID rather
            ' than by name, while initTargetFolder itself becomes the move target of the rule in
            ' InitComplete.
            initFolderId = initTargetFolder.EntryID

            ' Display jalralor folder 
            commonTools.displayFolder(jalralorFolder)

            ' Tâches finales....
            My.Component.Init.FinalTasks()
        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim nex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, ex)
            nex.ErrorNumber = enuExceptionNumber.AU7x6207_Init_Error
            Trace.TraceError("Error : " + nex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw nex
        Finally
            ' Runs on success and on both catch paths, dropping the copy descriptors whatever the
            ' outcome.
            copyFolderInfos = Nothing
            sourceFileInfos = Nothing
            tempFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Applies the message view, empties the working folder and, only for an online account,
    ''' replaces the JALRALOR rule so exactly one copy exists for PreTest and Test to find.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try
            Dim ret As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tâches recurrentes... 
            ret = My.Component.InitComplete.CommonTasks : If ret.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return ret
            End If

            ' Apply the view on JALRALOR folder
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, JalralorFolderManager.viewType.messageView, JalralorFolderManager.sort.byReceivedDate, True)

            ' Vide le répertoire de travail des fichiers supplémentaires 
            commonTools.emptyTheFolder(Paths.Workingfolder)

            ' The mode is queried afresh here instead of reading the stored value, so this phase
            ' follows the account's current state.
            If commonTools.getAccountConnectionMode() = Tools.Common.enuConnectionType.OnLine Then
                ' Remove previous rule create by JALRALOR
                deleteJALRALORRule("JALRALOR")

                ' creation de la rule JALRALOR dans outlook
                createJALRALORRule("JALRALOR", initTargetFolder, My.Component.Resources.AuResources.GetStringValue("var_body_target"))
            End If

            ' Tâches finales....
            ret = My.Component.InitComplete.FinalTasks : If ret.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return ret
            End If
        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim nex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, ex)
            nex.ErrorNumber = enuExceptionNumber.AU7x6207_InitComplete_Error
            Trace.TraceError("Error : " + nex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw nex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Checks, without changing anything, that the exercise is still in place: explorer shown,
    ''' inbox subfolder present and, when online, the rule present; the first check that is not Ok
    ''' ends the phase with that state.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim initTargetFolder As OutlookInterop.MAPIFolder = Nothing
        Dim folder As OutlookInterop.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            Dim ret As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tâches recurrentes... 
            ret = My.Component.PreTest.CommonTasks : If ret.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ret

            ' S'assure que l'explorer soit affiché
            ret = My.Component.PreTest.hasExplorer : If ret.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ret
            ' Brings the application forward before the checks.
            My.Component.ApplicationManager.Activate(False)
            ' Test reads this stored mode and does not query the account again, so the value
            ' captured here decides whether Test takes its offline branch.
            DirectCast(Me.pioResources, ResourceManager).ConnectionType = commonTools.getAccountConnectionMode()

            ' Verification de la présence du dossier dans la boite de reception
            folder = commonTools.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox), My.Component.Resources.AuResources.GetStringValue("var_folder_name"))
            ret = My.Component.PreTest.FolderExists(folder) : If ret.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ret

            ' Offline runs skip the rule check, since InitComplete creates the rule only when
            ' online.
            If DirectCast(Me.pioResources, ResourceManager).ConnectionType = Tools.Common.enuConnectionType.OnLine Then
                ' Verification de la présence de la règle dans la boite de reception
                ret = My.Component.PreTest.hasRule(getJALRALORRule("JALRALOR")) : If ret.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ret
            End If

            ' Tâches finales....
            ret = My.Component.PreTest.FinalTasks : If ret.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ret
            End If
        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim nex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString, ex)
            nex.ErrorNumber = enuExceptionNumber.AU7x6207_PreTest_Error
            Trace.TraceError("Error : " + nex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw nex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Scores from the rule's state alone: offline gives Score 0 with the not-connected message;
    ''' online with the rule still enabled gives 0 with Html_Response_A; online with Enabled False
    ''' gives 100 with HtmlWellDone. All three outcomes return an Ok state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        ' Result is ByRef, so the caller always receives this fresh object, even when an exception
        ' follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            ' Uses the mode stored in PreTest, so a connection that drops after PreTest still
            ' takes the online path here.
            If DirectCast(Me.pioResources, ResourceManager).ConnectionType = Tools.Common.enuConnectionType.OffLine Then
                result.Score = 0
                result.Message = Me.pioResources.GetStringValue("Html_Response_A_NotConnection")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Le test échoue si la règle est toujours active
            Dim rule As OutlookInterop.Rule = getJALRALORRule("JALRALOR")
            ' Only Enabled is checked, so a rule whose actions or conditions have been changed but
            ' which is still enabled scores 0.
            If rule.Enabled Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' C'est gagné
            result.Score = 100
            ' Reached only online with Enabled False; the common return below then reports Ok.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim nex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString, ex)
            nex.ErrorNumber = enuExceptionNumber.AU7x6207_Test_Error
            Trace.TraceError("Error : " + nex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw nex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Test")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes the exercise: removes the rule when online, deletes the inbox subfolder found by its
    ''' saved EntryID, restores user parameters, removes the exercise view, restores registry values
    ''' and runs the final tasks with Paths.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            Dim folder As OutlookInterop.MAPIFolder
            Dim ret As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tâches recurrentes... 
            ret = My.Component.TestComplete.CommonTasks()
            ' A non-Ok state ends the phase early, so registry values are restored here, except
            ' when the state asks to wait for a manual action, where they stay as they are.
            If ret.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If ret.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParams)
                End If
                Return ret
            End If

            ' Mirrors InitComplete: the rule is removed only while the account is online, so a
            ' rule made online and cleaned up offline remains.
            If commonTools.getAccountConnectionMode() = Tools.Common.enuConnectionType.OnLine Then
                ' Remove previous rule create by JALRALOR
                deleteJALRALORRule("JALRALOR")
            End If

            ' Delete last Folder reception dir in inbox
            folder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetFolderFromID(initFolderId)
            ' Skips the rename and delete when the saved ID no longer resolves to a folder.
            If Not (folder Is Nothing) Then
                ' Renaming to "JALRALOR1" ties this cleanup to Init, whose leftover scan also
                ' deletes an inbox subfolder of exactly that name, so a folder that survives
                ' this deletion is removed at the next Init.
                folder.Name = "JALRALOR1"
                jalralorManager.deleteCompleteFolder(folder)
            End If

            ' Restoration des parametres utilisateur
            My.Component.TestComplete.RestoreParamUser(userParams)

            ' Delete jalralor view
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderInbox))

            ' Restoration des valeurs de registres
            My.Component.TestComplete.RestoreRegistryValues(userParams)

            ' Tâches finales....
            My.Component.TestComplete.FinalTasks(Paths)
        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim nex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString, ex)
            nex.ErrorNumber = enuExceptionNumber.AU7x6207_TestComplete_Error
            Trace.TraceError("Error : " + nex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw nex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Finds the rule with getJALRALORRule, which reads its own rules collection, then removes it
    ''' by name from a second collection read here and saves that one; at most one matching rule
    ''' goes per call, and any exception is swallowed so cleanup carries on.
    ''' </summary>
    Private Sub deleteJALRALORRule(ByVal ruleName As String)
        TraceHelp.DebutTrace(Me.GetType().ToString, "deleteJALRALORRule")
        Try
            Dim rule As OutlookInterop.Rule
            Dim rules As OutlookInterop.Rules = My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRules()
            rule = getJALRALORRule(ruleName)

            ' Nothing means no rule matched, so nothing is removed or saved.
            If rule Is Nothing = False Then
                rules.Remove(rule.Name)
                rules.Save()
            End If
        Catch ex As Exception
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "deleteJALRALORRule")
    End Sub

    ''' <summary>
    ''' Returns the first rule in the default store whose name equals ruleName ignoring case, or
    ''' Nothing when none matches or reading the rules fails.
    ''' </summary>
    Private Function getJALRALORRule(ByVal ruleName As String) As OutlookInterop.Rule
        TraceHelp.DebutTrace(Me.GetType().ToString, "getJALRALORRule")
        Try
            Dim myRule As OutlookInterop.Rule
            Dim rules As OutlookInterop.Rules = My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRules()

            For Each myRule In rules
                ' Both sides are lowercased, so "Jalralor" and "JALRALOR" match each other.
                If myRule.Name.ToLower = ruleName.ToLower Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "getJALRALORRule")
                    Return myRule
                End If
            Next

            TraceHelp.FinTrace(Me.GetType().ToString, "getJALRALORRule")
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates a receive rule that moves incoming mail into targetFolder unless the body contains
    ''' textBody, and saves the rule set; any failure is swallowed, leaving no rule for PreTest's
    ''' hasRule check to find.
    ''' </summary>
    Private Sub createJALRALORRule(ByVal ruleName As String, ByVal targetFolder As OutlookInterop.MAPIFolder, ByVal textBody As String)
        TraceHelp.DebutTrace(Me.GetType().ToString, "createJALRALORRule")
        Try
            Dim rules As OutlookInterop.Rules = My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRules()
            Dim newRule As OutlookInterop.Rule
            ' olRuleReceive makes the rule act on incoming mail, which is what the MoveToFolder
            ' action needs.
            newRule = rules.Create(ruleName, OutlookInterop.OlRuleType.olRuleReceive)

            ' Action de la Rule "Deplacer vers le dossier JALRALOR"
            Dim moveAction As OutlookInterop.MoveOrCopyRuleAction = newRule.Actions.MoveToFolder
            moveAction.Enabled = True
            moveAction.Folder = targetFolder

            ' Condition de la rule
            ' Exception texte : - Si dans le text
            Dim textCond As OutlookInterop.TextRuleCondition = newRule.Exceptions.Body
            ' Set through Exceptions rather than Conditions, so a message whose body contains
            ' textBody is exempt from the move, and every other received message is moved.
            textCond.Enabled = True
            textCond.Text = New String() {textBody}

            ' Without Save the new rule, its action and its exception would not be written to the
            ' store.
            rules.Save()
        Catch ex As Exception
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "createJALRALORRule")
    End Sub
#End Region

#Region "ResourceManager Class"
    ''' <summary>
    ''' Keys the resources by this class's own type name, so each unit reads its own strings from
    ''' the given assembly.
    ''' </summary>
    Public Overrides Sub SetResource(ByVal resourceAssembly As System.Reflection.Assembly)
        pioResources = New ResourceManager(Me.GetType().Name, resourceAssembly)
    End Sub
    ''' <summary>
    ''' Adds a connection mode to the base resource manager; PreInit and PreTest set it, and
    ''' HtmlQuery and Test read it.
    ''' </summary>
    Public Class ResourceManager
        Inherits TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager

        Sub New(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

        Private eConnectionType As Tools.Common.enuConnectionType
        ''' <summary>
        ''' Offline gives Html_Query_NotConnection and any other mode gives Html_Query, matching the
        ''' offline branch that Test scores.
        ''' </summary>
        Public Overrides ReadOnly Property HtmlQuery() As String
            Get
                If Me.ConnectionType = Tools.Common.enuConnectionType.OffLine Then Return MyBase.GetStringValue("Html_Query_NotConnection")
                Return MyBase.GetStringValue("Html_Query")
            End Get
        End Property

        Public Property ConnectionType() As Tools.Common.enuConnectionType
            Get
                Return eConnectionType
            End Get
            Set(ByVal value As Tools.Common.enuConnectionType)
                eConnectionType = value
            End Set
        End Property
    End Class
#End Region

End Class
