' Grades a mail-rule exercise in Outlook across the assigned-unit lifecycle. PreInit checks the
' environment and saves user settings. Init copies the exercise file, builds the JALRALOR exercise
' folder with its items and recreates an Inbox subfolder named by the "var_text" resource.
' InitComplete removes any rule that isJALRALORRule accepts and records the remaining rule names,
' Test scores 100 when at least one accepted rule exists, and TestComplete removes unrecorded
' rules, deletes the subfolder and restores settings. State passes between phases through the
' fields, so the phases must run in this order.
Option Explicit On
Option Strict On
Option Infer On

Imports OutlookInterop = Microsoft.Office.Interop.Outlook

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools

Friend Class AU7x8206
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit and read back by the Restore calls
    ''' in TestComplete, so the same instance must live from one phase to the other.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private jalralorManager As New Tools.JalralorFolderManager
    Private commonTools As New Tools.Common
    Dim dialogBox As New Tools.DialogBox
    ''' <summary>
    ''' Exercise folder created and filled in Init, then shown to the user; TestComplete reaches the
    ''' folder again through getJalralorExerciseFolder rather than through this field.
    ''' </summary>
    Private jalralorFolder As OutlookInterop.MAPIFolder = Nothing
    ''' <summary>
    ''' EntryID of the "var_text" Inbox subfolder, saved at the end of Init so TestComplete can look
    ''' the folder up by ID instead of by name.
    ''' </summary>
    Private initFolderId As String
    ''' <summary>
    ''' Rule names present after InitComplete's cleanup. It stays Nothing when the account was
    ''' offline at that point, and TestComplete then skips rule removal.
    ''' </summary>
    Private listInitRules As List(Of String)
    ''' <summary>
    ''' Scratch value read by findInitRule; deleteRules sets it just before each Exists call,
    ''' because the predicate passed there receives only the recorded name.
    ''' </summary>
    Private ruleName As String

#Region "INIT"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' CType throws InvalidCastException if the base property holds a Paths object of another type.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return CType(MyBase.Paths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

    ''' <summary>
    ''' Error numbers put on the WindowsApplicationException that each lifecycle phase throws when
    ''' it wraps an unexpected exception, one value per phase.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x8206_PreInit_Error = 74541833
        AU7x8206_Init_Error = 74541834
        AU7x8206_InitComplete_Error = 74541835
        AU7x8206_PreTest_Error = 74541836
        AU7x8206_Test_Error = 74541837
        AU7x8206_TestComplete_Error = 74541838
    End Enum

    ''' <summary>
    ''' Vérification de l’environnement client lors du préchargement de la classe.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Each check returns its ReadyState as soon as it is not Ok, so the later steps, such as
        ' saving settings and showing the Inbox, run only once the earlier checks pass.
        Try
            Dim rsReadyState As AssignedUnit.ReadyState

            rsReadyState = My.Component.PreInit.initAU(Resources)
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rsReadyState
            rsReadyState = My.Component.PreInit.IsValidApplication
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rsReadyState
            rsReadyState = My.Component.PreInit.IsDialogBoxClosed
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rsReadyState
            ' The values saved here are the ones TestComplete's RestoreRegistryValues puts back.
            My.Component.PreInit.SaveRegistryValues(userParameters)
            rsReadyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rsReadyState
            rsReadyState = My.Component.PreInit.isCorrectAccount
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rsReadyState
            ' Stores the online or offline mode on the nested ResourceManager, whose HtmlQuery
            ' picks its text from it; PreTest refreshes the value.
            CType(pioResources, ResourceManager).ConnectionType = commonTools.getAccountConnectionMode()
            My.Component.PreInit.SaveParamUser(userParameters)
            commonTools.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderInbox, OutlookInterop.OlWindowState.olMaximized)
            rsReadyState = My.Component.PreInit.FinalTasks
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rsReadyState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU7x8206_PreInit_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step returned Ok; the base class supplies the final state.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Initialisation de l'UA
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim initFolder As OutlookInterop.MAPIFolder = Nothing
        Dim fiFileInfos As FileInfos

        Try
            Dim rsReadyState As AssignedUnit.ReadyState

            rsReadyState = My.Component.Init.CommonTasks
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return rsReadyState
            End If
            ' The copy covers the single file pair named by the File_SourceName_1 and
            ' File_DestinationName_1 resources, going from SourceFilePath to Workingfolder.
            Dim foFolderInfos As FolderInfos = New FolderInfos With {
            .SourceFolder = Paths.SourceFilePath,
            .DestinationFolder = Paths.Workingfolder}

            fiFileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            foFolderInfos.FileInfosList.Add(fiFileInfos)

            FileSystem.FileCopy(foFolderInfos, False)
            ' Creates the exercise folder under Inbox and fills it from Paths; the folder is
            ' displayed at the end of Init.
            jalralorFolder = jalralorManager.createJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderInbox)
            jalralorManager.createJalralorItems(jalralorFolder, Paths)
            ' Deletes every Inbox subfolder whose name equals the "var_text" resource ignoring
            ' case, so that no such folder is left before it is set up again below.
            For Each initFolder In My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox).Folders
                If initFolder.Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_text").ToLower Then
                    jalralorManager.deleteCompleteFolder(initFolder)
                End If
            Next

            ' A second pass checks whether such a folder still exists. When one is found, Exit For
            ' leaves initFolder pointing at it.
            Dim bExist As Boolean = False
            For Each initFolder In My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox).Folders
                If initFolder.Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_text").ToLower Then
                    bExist = True
                    Exit For
                End If
            Next

            ' Otherwise the folder is added fresh. Either way, initFolder ends up as the folder
            ' whose EntryID is kept for TestComplete.
            If Not bExist Then initFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox).Folders.Add(My.Component.Resources.AuResources.GetStringValue("var_text"))

            initFolderId = initFolder.EntryID
            commonTools.displayFolder(jalralorFolder)

            My.Component.Init.FinalTasks()

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU7x8206_Init_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae

        Finally
            fiFileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim listOldRules As List(Of OutlookInterop.Rule) = New List(Of OutlookInterop.Rule)

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim rsReadyState As AssignedUnit.ReadyState

            rsReadyState = My.Component.InitComplete.CommonTasks
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rsReadyState
            End If
            ' Applies the JALRALOR message view, sorted by received date, to the folder currently
            ' shown in the active explorer.
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, Tools.JalralorFolderManager.viewType.messageView, Tools.JalralorFolderManager.sort.byReceivedDate, True)
            ' Empties the working folder that Init copied the exercise file into.
            commonTools.emptyTheFolder(Paths.Workingfolder)
            ' The list is created only when online, so it stays Nothing when offline. In
            ' that case no rules are read or removed.
            listInitRules = Nothing
            ' Accepted rules are removed before the names are recorded. Any rule that
            ' deleteJALRALORRules failed to remove is recorded as well, and so survives
            ' TestComplete's cleanup.
            If commonTools.getAccountConnectionMode = Tools.Common.enuConnectionType.OnLine Then
                listInitRules = New List(Of String)
                deleteJALRALORRules(My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRules)
                ' GetRules is called again instead of reusing the collection passed above, so the
                ' names reflect the state after the removals were saved.
                For Each rule As OutlookInterop.Rule In My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRules
                    listInitRules.Add(rule.Name)
                Next
            End If
            rsReadyState = My.Component.InitComplete.FinalTasks(True)
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rsReadyState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU7x8206_InitComplete_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae

        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

#End Region

#Region "TEST"

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim rsReadyState As AssignedUnit.ReadyState

            rsReadyState = My.Component.PreTest.CommonTasks
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rsReadyState
            rsReadyState = My.Component.PreTest.hasExplorer
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rsReadyState
            My.Component.ApplicationManager.Activate(False)
            ' Checks, through FolderExists, the Inbox subfolder found by the "var_text" resource
            ' name, which is the folder Init created.
            rsReadyState = My.Component.PreTest.FolderExists(commonTools.getFolderByName(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox), My.Component.Resources.AuResources.GetStringValue("var_text")))
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rsReadyState
            ' Read again here so Test and HtmlQuery use the connection mode current at PreTest
            ' rather than the one from PreInit.
            CType(pioResources, ResourceManager).ConnectionType = commonTools.getAccountConnectionMode()
            rsReadyState = My.Component.PreTest.FinalTasks
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsReadyState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU7x8206_PreTest_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The result is always replaced, so any value passed in by the caller is discarded.
        result = New Result()

        Try
            ' Offline grading gives 0 with a dedicated message but still returns Ok, so the phase
            ' counts as completed.
            If CType(pioResources, ResourceManager).ConnectionType = Tools.Common.enuConnectionType.OffLine Then
                result.Score = 0
                result.Message = pioResources.GetStringValue("Html_Response_SRF_NotConnection")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A fresh GetRules is scanned, and one accepted rule is enough for full marks. For
            ' example, a rule that moves mail to the "var_text" folder and whose first body
            ' keyword matches, with no matching subject keyword, scores 100.
            If getListJALRALORRules(My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRules).Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Scores are only 0 or 100; there is no partial credit.
            result.Score = 100

            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU7x8206_Test_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim oFolder As OutlookInterop.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim rsReadyState As AssignedUnit.ReadyState

            rsReadyState = My.Component.TestComplete.CommonTasks
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks fails, registry values are restored right away, except when the
                ' state asks for a dialog and manual action; in that case they stay as saved.
                If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return rsReadyState
            End If
            ' Both conditions are needed: the account must be online now, and a list must have
            ' been recorded in InitComplete, since deleteRules keeps only the names on that list.
            If commonTools.getAccountConnectionMode = Tools.Common.enuConnectionType.OnLine AndAlso listInitRules IsNot Nothing Then
                deleteRules()
            End If
            ' A lookup failure leaves oFolder as Nothing, and the deletion below is then skipped.
            Try
                oFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetFolderFromID(initFolderId)
            Catch ex As Exception
            End Try
            If Not oFolder Is Nothing Then
                Try
                    ' The folder is renamed to the Deleted Items folder's name and then removed
                    ' with deleteCompleteFolder. A failure in either step is ignored so the rest
                    ' of the cleanup still runs.
                    Dim defaultFolder As OutlookInterop.MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderDeletedItems)
                    oFolder.Name = defaultFolder.Name
                    jalralorManager.deleteCompleteFolder(oFolder)
                Catch ex As Exception
                End Try
            End If
            ' Restore order: user parameters, then the exercise folder's view, then registry
            ' values, then FinalTasks with Paths.
            My.Component.TestComplete.RestoreParamUser(userParameters)
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderInbox))
            My.Component.TestComplete.RestoreRegistryValues(userParameters)
            rsReadyState = My.Component.TestComplete.FinalTasks(Paths)
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return rsReadyState

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU7x8206_TestComplete_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

    ''' <summary>
    ''' Suppression des règles de type JALRALOR
    ''' </summary>
    ''' <param name="rules">Collection des règles </param>
    Private Sub deleteJALRALORRules(rules As OutlookInterop.Rules)

        TraceHelp.DebutTrace(Me.GetType.ToString, "deleteJALRALORRules")

        Dim listJALRALORRules As List(Of OutlookInterop.Rule)

        ' Accepted rules are collected first and removed by name afterwards, so the Rules
        ' collection is not changed while being enumerated. Save runs after each removal. Any
        ' error silently stops the loop and leaves the later rules in place.
        Try
            listJALRALORRules = getListJALRALORRules(rules)
            For Each rule As OutlookInterop.Rule In listJALRALORRules
                rules.Remove(rule.Name)
                rules.Save(False)
            Next
        Catch ex As Exception
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "deleteJALRALORRules")

    End Sub

    ''' <summary>
    ''' Listing des règles de type JALRALOR
    ''' </summary>
    ''' <param name="Rules">Collection des règles </param>
    Private Function getListJALRALORRules(ByVal Rules As OutlookInterop.Rules) As List(Of OutlookInterop.Rule)
        Dim liste As List(Of OutlookInterop.Rule) = New List(Of OutlookInterop.Rule)
        Dim rule As OutlookInterop.Rule = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "getListJALRALORRules")

        Try
            ' Any exception ends the scan and the rules found so far are returned, so a failure
            ' reads as fewer or no accepted rules.
            For Each rule In Rules
                If isJALRALORRule(rule) Then liste.Add(rule)
            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "getListJALRALORRules")
            Return liste
        Catch ex As Exception
            Return liste
        End Try

    End Function

    ''' <summary>
    ''' Contrôle si l'JALRALOR Rule existe.
    ''' </summary>
    ''' <param name="rule">JALRALOR Rule</param>
    Private Function isJALRALORRule(rule As OutlookInterop.Rule) As Boolean

        ' A rule is accepted only if its move-to-folder action targets a folder whose name equals
        ' the "var_text" resource (compared with = and no ToLower). In addition, either its first
        ' body keyword equals that value ignoring case while the first subject keyword does not,
        ' or its first body-or-subject keyword equals it. Only the first keyword of each condition
        ' is checked.
        Dim rg1Subject As Boolean = False
        Dim rg1Body As Boolean = False
        Dim rg1BodyOrSubject As Boolean = False

        TraceHelp.DebutTrace(Me.GetType.ToString, "isJALRALORRule")

        Try
            If rule.Actions.MoveToFolder.Folder IsNot Nothing Then
                If rule.Actions.MoveToFolder.Folder.Name = My.Component.Resources.AuResources.GetStringValue("var_text") Then
                    If rule.Conditions.Subject.Text IsNot Nothing Then
                        If CType(rule.Conditions.Subject.Text, String()).Length > 0 Then
                            If (CType(rule.Conditions.Subject.Text, String())(0).ToLower() = My.Component.Resources.AuResources.GetStringValue("var_text").ToLower()) Then rg1Subject = True
                        End If
                    End If
                    If rule.Conditions.Body.Text IsNot Nothing Then
                        If CType(rule.Conditions.Body.Text, String()).Length > 0 Then
                            If (CType(rule.Conditions.Body.Text, String())(0).ToLower() = My.Component.Resources.AuResources.GetStringValue("var_text").ToLower()) Then rg1Body = True
                        End If
                    End If
                    If rule.Conditions.BodyOrSubject.Text IsNot Nothing Then
                        If CType(rule.Conditions.BodyOrSubject.Text, String()).Length > 0 Then
                            If (CType(rule.Conditions.BodyOrSubject.Text, String())(0).ToLower() = My.Component.Resources.AuResources.GetStringValue("var_text").ToLower()) Then rg1BodyOrSubject = True
                        End If
                    End If
                End If
            End If
            ' Worked cases: a body match alone gives (True And True) Or False = True. Body and
            ' subject both matching gives (True And False) Or False = False. A subject match alone
            ' gives False. A body-or-subject match gives True whatever the other two are.
            If ((rg1Body = True) And (rg1Subject = False)) Or (rg1BodyOrSubject = True) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Any error while reading the rule's actions or conditions counts as not accepted.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Suppression des règles créées par l'utilisateur
    ''' </summary>
    Private Sub deleteRules()

        Dim oldRuleNames As New List(Of String)
        Dim ruleNames As OutlookInterop.Rules

        TraceHelp.DebutTrace(Me.GetType.ToString, "deleteRules")

        Try
            ' Names are copied first so that removals do not disturb the enumeration. Each name
            ' that is not on listInitRules is removed and saved at once; for example, recorded
            ' {"A","B"} and current {"A","B","C"} removes only "C". Any error silently stops the
            ' loop.
            ruleNames = My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRules
            For Each rule As OutlookInterop.Rule In ruleNames
                oldRuleNames.Add(rule.Name)
            Next
            For Each oldRule In oldRuleNames
                ruleName = oldRule
                ' Exists calls findInitRule with each recorded name, and findInitRule compares it
                ' against the ruleName field set on the previous line.
                If Not listInitRules.Exists(AddressOf Me.findInitRule) Then
                    ruleNames.Remove(ruleName)
                    ruleNames.Save(False)
                End If
            Next
        Catch ex As Exception
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "deleteRules")

    End Sub

    ''' <summary>
    ''' Recherche la règle dans les règles initiales.
    ''' </summary>
    ''' <param name="pisNameRule">Nom de la règle</param>
    Public Function findInitRule(pisNameRule As String) As Boolean
        ' The argument is a recorded name and the candidate comes from the ruleName field, so the
        ' result is meaningful only right after deleteRules has set that field.
        If pisNameRule = ruleName Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "Resources"

    Public Overrides Sub SetResource(ByVal resourceAssembly As Reflection.Assembly)
        ' Creates the nested ResourceManager named after this class. The CType casts of
        ' pioResources in PreInit, PreTest and Test rely on this exact type.
        pioResources = New ResourceManager(Me.GetType.Name, resourceAssembly)
    End Sub

    Public Class ResourceManager
        Inherits Client.Plugin.Base.V1.AssignedUnit.ResourceManager

        ''' <summary>
        ''' Set from getAccountConnectionMode in PreInit and PreTest, and read by HtmlQuery and
        ''' Test.
        ''' </summary>
        Private eConnectionType As Tools.Common.enuConnectionType

        Public Overrides ReadOnly Property HtmlQuery As String
            Get
                ' Offline gives the not-connected query text; any other mode gives the normal one.
                If ConnectionType = Tools.Common.enuConnectionType.OffLine Then Return GetStringValue("Html_Query_NotConnection")
                Return GetStringValue("Html_Query")
            End Get
        End Property

        Public Property ConnectionType As Tools.Common.enuConnectionType
            Get
                Return eConnectionType
            End Get
            Set(value As Tools.Common.enuConnectionType)
                eConnectionType = value
            End Set
        End Property

        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

    End Class

#End Region

End Class
