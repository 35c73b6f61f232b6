' Runs one graded Outlook exercise through the plugin phases PreInit, Init, InitComplete, PreTest,
' Test and TestComplete, each returning a ReadyState. PreInit checks the environment and saves
' user and registry settings. Init copies a file, builds the exercise folder and its items, and
' creates an Inbox subfolder named by the var_text resource, keeping its EntryID. InitComplete, in
' online mode, installs a receive rule of the same name that moves mail into that subfolder. Test
' scores 100 only when ConnectionType is nonzero and that rule is found and not enabled, and
' TestComplete removes the rule and subfolder and restores the saved settings. The fields carry
' state from one phase to the next, so the phases must run in that order on one instance.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.My.Component.Resources
Imports MSOutlook = Microsoft.Office.Interop.Outlook
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' Every phase follows one pattern. A helper ReadyState that is not Ok is returned at once. A
''' WindowsApplicationException is rethrown unchanged. Any other exception is wrapped with this
''' phase's enuExceptionNumber, logged with Trace.TraceError and thrown.
''' </summary>
Friend Class AU7x8207
    Inherits AssignedUnitModel

#Region "Types"

    ''' <summary>
    ''' Cette énumération contient l'ensemble des exceptions qui peuvent être 
    ''' levée par l'AssignedUnit.
    ''' </summary>
    ''' <remarks>
    ''' Cet enum doit comporter la numérotation d'erreur pour toutes les 
    ''' exceptions définies dans cette AssignedUnit.
    ''' </remarks>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each value is set as ErrorNumber by exactly one phase's generic catch block, PreInit
        ''' through TestComplete in declaration order, so a logged number tells which phase failed.
        ''' </summary>
        AU7x8207_PreInit_Error = 74541839
        AU7x8207_Init_Error = 74541840
        AU7x8207_InitComplete_Error = 74541841
        AU7x8207_PreTest_Error = 74541842
        AU7x8207_Test_Error = 74541843
        AU7x8207_TestComplete_Error = 74541844
    End Enum

#End Region

#Region "Champs"

    ''' <summary>
    ''' Permet d'accéder aux paramètres de l'utilisateurs
    ''' </summary>
    Private userParams As New UserParameters()

    ''' <summary>
    ''' Permet de gérer la création des dossiers et items Jalralor
    ''' </summary>
    Private jalralorManager As New JalralorFolderManager()

    ''' <summary>
    ''' Permet de faire un ensemble de traitement commun
    ''' </summary>
    Private commonHelper As New Tools.Common()

    ''' <summary>
    ''' Traite le fait que la boite de dialogue doit être fermée
    ''' </summary>
    Private dialogBoxHelper As New DialogBox()

    ''' <summary>
    ''' Exercise folder returned by createJalralorExerciseFolder in Init, where it is filled with
    ''' items and then passed to displayFolder.
    ''' </summary>
    Private jalralorFolder As MSOutlook.MAPIFolder = Nothing

    ''' <summary>
    ''' EntryID of initTargetFolder, kept so that TestComplete can find the subfolder again through
    ''' GetFolderFromID rather than by name.
    ''' </summary>
    Private initFolderId As String
    ''' <summary>
    ''' Inbox subfolder created in Init and used by InitComplete as the move target of the rule.
    ''' Only Init sets it, so InitComplete depends on Init having run on this same instance.
    ''' </summary>
    Private initTargetFolder As MSOutlook.MAPIFolder = Nothing

#End Region

#Region "Accesseurs"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return (New System.Guid())
        End Get
    End Property

    ''' <summary>
    ''' Permet de récuperer une instance de paths avec le type approprié
    ''' </summary>
    ''' <remarks>
    ''' Cette propriétés expose seulement la nouvelle instance de Paths
    ''' car les membre du Namespace Component sont implementer avec le 
    ''' mot clé Friend et ils sont donc accesible en lecture seule seulement dans cet Assembly
    ''' </remarks>
    Protected Shadows Property Paths As Component.Paths
        Get
            ' CType throws InvalidCastException if the base holds a Paths object of another type.
            ' SourceFilePath and Workingfolder, used by Init and InitComplete, are read through
            ' this property.
            Return CType(MyBase.Paths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Runs the environment checks in a fixed order and stops at the first one that is not Ok,
    ''' returning its ReadyState. The registry and user settings are saved only after the resource,
    ''' application and dialog-box checks pass, so an early failure returns before anything is
    ''' saved.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim tempReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            tempReadyState = My.Component.PreInit.initAU(Me.Resources)

            If (Not (tempReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)) Then
                Return tempReadyState
            End If

            tempReadyState = My.Component.PreInit.IsValidApplication()

            If (Not (tempReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)) Then
                Return tempReadyState
            End If

            tempReadyState = My.Component.PreInit.IsDialogBoxClosed()

            If (Not (tempReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)) Then
                Return tempReadyState
            End If

            ' TestComplete later restores from this same userParams instance, so this save must
            ' happen in PreInit, before any later phase runs.
            My.Component.PreInit.SaveRegistryValues(userParams)

            tempReadyState = My.Component.PreInit.CommonTasks(AuResources.ApplicationProcessName, Paths)

            If (Not (tempReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)) Then
                Return tempReadyState
            End If


            tempReadyState = My.Component.PreInit.isCorrectAccount

            If (Not (tempReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)) Then
                Return tempReadyState
            End If

            ' The detected connection mode is stored on the resource manager, where HtmlQuery
            ' picks its text from it and Test reads it to choose its scoring path. The DirectCast
            ' requires SetResource to have created the nested ResourceManager.
            DirectCast(Me.pioResources, ResourceManager).ConnectionType = commonHelper.getAccountConnectionMode

            'Sauvegarder mes paramètres pour mes items et titres
            My.Component.PreInit.SaveParamUser(userParams)

            'Ouvrir outlook
            commonHelper.displayExplorer(MSOutlook.OlDefaultFolders.olFolderInbox, MSOutlook.OlWindowState.olMaximized)

            tempReadyState = My.Component.PreInit.FinalTasks()

            If Not tempReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

                Return tempReadyState
            End If

        Catch exp As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            ' An exception that already carries an error number from deeper code is rethrown with
            ' its original stack and number.
            Throw

        Catch exp As Exception

            Dim windowsAppException As WindowsApplicationException

            ' Any other exception becomes the InnerException of a new WindowsApplicationException
            ' tagged with the PreInit number, so this phase's Try block only lets
            ' WindowsApplicationException escape.
            windowsAppException = New WindowsApplicationException( _
                  String.Concat( _
                     "Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                     , Me.GetType().ToString()),
                     exp)
            windowsAppException.ErrorNumber = enuExceptionNumber.AU7x8207_PreInit_Error

            Trace.TraceError( _
                     String.Concat( _
                        "Error : ", _
                        windowsAppException.ToString() _
                        ) _
                     )

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw windowsAppException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only when every check returned Ok; the final ReadyState then comes from the base
        ' implementation.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Prepares the exercise content. It copies a resource-named file into the working folder,
    ''' creates the exercise folder and its items, removes leftover subfolders from an earlier run,
    ''' and creates a fresh target subfolder.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' Declared outside the Try so that the Finally block can clear it on every exit path.
        Dim copyFileInfos As Client.Plugin.Base.Component.FileInfos

        Try

            Dim tempReadystate As Client.Plugin.Base.AssignedUnit.ReadyState

            tempReadystate = My.Component.Init.CommonTasks()

            If (Not (tempReadystate.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return tempReadystate
            End If

            ' One FolderInfos describes a single copy from Paths.SourceFilePath to
            ' Paths.Workingfolder. Its file list gets one entry whose source and destination names
            ' both come from resources.
            Dim sourceFolderInfos As New Client.Plugin.Base.Component.FolderInfos()

            sourceFolderInfos.SourceFolder = Paths.SourceFilePath
            sourceFolderInfos.DestinationFolder = Paths.Workingfolder

            copyFileInfos = New Client.Plugin.Base.Component.FileInfos(AuResources.GetStringValue("File_SourceName_1"), AuResources.GetStringValue("File_DestinationName_1"))
            sourceFolderInfos.FileInfosList.Add(copyFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(sourceFolderInfos, False)

            jalralorFolder = jalralorManager.createJalralorExerciseFolder(MSOutlook.OlDefaultFolders.olFolderInbox)

            ' Items are created in the folder just returned, so createJalralorExerciseFolder must
            ' succeed first.
            jalralorManager.createJalralorItems(jalralorFolder, Paths)

            ' deleting the item if it exists
            Dim inboxFolders As MSOutlook.Folders = ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MSOutlook.OlDefaultFolders.olFolderInbox).Folders
            ' Walks the Inbox subfolders from the last index down to 1. Outlook collections are
            ' 1-based, and deleting a folder shifts the indices of the folders after it, so a
            ' forward loop would skip the folder that follows each deletion.
            For i As Integer = inboxFolders.Count To 1 Step -1
                Dim item As Microsoft.Office.Interop.Outlook.MAPIFolder = inboxFolders.Item(i)
                ' Two names are cleared. The first is any case variant of var_text. The second is
                ' the exact, case-sensitive name made of JALRALOR_ plus the localized Deleted
                ' Items folder name. VB's Or evaluates both sides on every pass.
                If item.Name.ToLower = AuResources.GetStringValue("var_text").ToLower Or item.Name = "JALRALOR_" + ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MSOutlook.OlDefaultFolders.olFolderDeletedItems).Name Then

                    jalralorManager.deleteCompleteFolder(item)

                End If

            Next

            ' Created only after the cleanup loop, so Folders.Add does not meet a leftover folder
            ' with the same name.
            initTargetFolder = ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MSOutlook.OlDefaultFolders.olFolderInbox).Folders.Add(AuResources.GetStringValue("var_text"))
            ' The EntryID is read right after creation; TestComplete finds the folder again by
            ' this ID.
            initFolderId = initTargetFolder.EntryID


            commonHelper.displayFolder(jalralorFolder)

            My.Component.Init.FinalTasks()

        Catch exp As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw

        Catch exp As Exception

            Dim windowsAppException As WindowsApplicationException

            windowsAppException = New WindowsApplicationException( _
                  String.Concat( _
                     "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                     , Me.GetType().ToString()),
                     exp)
            windowsAppException.ErrorNumber = enuExceptionNumber.AU7x8207_Init_Error

            Trace.TraceError( _
                     String.Concat( _
                        "Error : ", _
                        windowsAppException.ToString() _
                        ) _
                     )

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw windowsAppException

        Finally

            copyFileInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Applies the JALRALOR message view, sorted by received date, to the active explorer's current
    ''' folder; Init's displayFolder call runs before this phase.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            Dim tempReadystate As Client.Plugin.Base.AssignedUnit.ReadyState

            tempReadystate = My.Component.InitComplete.CommonTasks()

            If (Not (tempReadystate.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return tempReadystate
            End If

            jalralorManager.applyFolderView("JALRALOR", _
                                       ApplicationManager.Application.ActiveExplorer.CurrentFolder, _
                                       JalralorFolderManager.viewType.messageView, _
                                       JalralorFolderManager.sort.byReceivedDate, _
                                       True)

            ' Workingfolder, the destination of Init's file copy, is emptied here.
            commonHelper.emptyTheFolder(Paths.Workingfolder)

            ' Rules are handled only in OnLine mode. Any existing rule named var_text is deleted
            ' before the new one is created, so a rerun does not stack on a rule left by an
            ' earlier run. The same var_text string serves as the rule name, the body exception
            ' text and the target folder's name.
            If (commonHelper.getAccountConnectionMode = Tools.Common.enuConnectionType.OnLine) Then
                deleteTechnimartRule(AuResources.GetStringValue("var_text"))

                createTechnimartRule(AuResources.GetStringValue("var_text"), initTargetFolder, AuResources.GetStringValue("var_text"))
            End If

            tempReadystate = My.Component.InitComplete.FinalTasks(True)
            If (Not (tempReadystate.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return tempReadystate
            End If

        Catch exp As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw

        Catch exp As Exception

            Dim windowsAppException As WindowsApplicationException

            windowsAppException = New WindowsApplicationException( _
                  String.Concat( _
                     "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                     , Me.GetType().ToString()),
                     exp)
            windowsAppException.ErrorNumber = enuExceptionNumber.AU7x8207_InitComplete_Error

            Trace.TraceError( _
                     String.Concat( _
                        "Error : ", _
                        windowsAppException.ToString() _
                        ) _
                     )

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw windowsAppException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Checks that the state built by Init and InitComplete still exists before scoring: the target
    ''' subfolder under the Inbox and, in OnLine mode, the rule.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            Dim tempreadystate As Client.Plugin.Base.AssignedUnit.ReadyState

            tempreadystate = My.Component.PreTest.CommonTasks()

            If (Not (tempreadystate.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)) Then

                Return tempreadystate

            End If

            'Check Explorer
            tempreadystate = My.Component.PreTest.hasExplorer()
            If (Not (tempreadystate.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)) Then
                Return tempreadystate

            End If

            'Activate Outlook Application
            ApplicationManager.Activate(False)

            ' The connection mode is read again after Outlook is activated, so the rule check
            ' below and Test use the mode current at this point rather than the one stored in
            ' PreInit.
            DirectCast(Me.pioResources, ResourceManager).ConnectionType = commonHelper.getAccountConnectionMode

            ' getFolderByName searches the Inbox for the var_text subfolder, and FolderExists
            ' turns that lookup into the ReadyState.
            tempreadystate = My.Component.PreTest.FolderExists(commonHelper.getFolderByName(ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MSOutlook.OlDefaultFolders.olFolderInbox), AuResources.GetStringValue("var_text")))
            If (Not (tempreadystate.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)) Then

                Return tempreadystate

            End If

            ' When the mode is not OnLine the rule check is skipped, matching InitComplete, which
            ' creates the rule only in OnLine mode.
            If (DirectCast(Me.pioResources, ResourceManager).ConnectionType = Tools.Common.enuConnectionType.OnLine) Then
                tempreadystate = My.Component.PreTest.hasRule(getTechnimartRule(AuResources.GetStringValue("var_text")))
                If (Not (tempreadystate.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)) Then

                    Return tempreadystate

                End If
            End If


            tempreadystate = My.Component.PreTest.FinalTasks()

            If Not tempreadystate.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return tempreadystate

            End If

        Catch exp As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw

        Catch exp As Exception

            Dim windowsAppException As WindowsApplicationException

            windowsAppException = New WindowsApplicationException( _
                  String.Concat( _
                     "Une erreur est survenue durant la phase de pré-test de la classe : " _
                     , Me.GetType().ToString()),
                     exp)
            windowsAppException.ErrorNumber = enuExceptionNumber.AU7x8207_PreTest_Error

            Trace.TraceError( _
                     String.Concat( _
                        "Error : ", _
                        windowsAppException.ToString() _
                        ) _
                     )

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw windowsAppException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the exercise. With ConnectionType 0 it scores 0 with the
    ''' Html_Response_SRF_NotConnection text. Otherwise it scores 0 while the var_text rule is
    ''' enabled, and 100 when the rule is found and not enabled. Example: in OnLine mode with the
    ''' rule's Enabled false, both early returns are skipped and the result gets Score 100 and
    ''' HtmlWellDone.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' The result is replaced on entry, so any value the caller passed ByRef is discarded, and
        ' every return below hands back this fresh result.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Try

            ' The enum field is compared with zero directly; ConnectionType is also zero when
            ' neither PreInit nor PreTest assigned it, since that is the field's default.
            If (DirectCast(Me.pioResources, ResourceManager).ConnectionType = 0) Then
                result.Score = 0
                result.Message = DirectCast(Me.pioResources, ResourceManager).GetStringValue("Html_Response_SRF_NotConnection")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' The rule is looked up again by case-insensitive name; PreTest has already
                ' checked that it is present in OnLine mode.
                If (getTechnimartRule(AuResources.GetStringValue("var_text")).Enabled) Then

                    result.Score = 0
                    result.Message = AuResources.GetStringValue("Html_Response_SRF")

                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            End If

            result.Score = 100
            result.Message = AuResources.HtmlWellDone

        Catch exp As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw

        Catch exp As Exception

            Dim windowsAppException As WindowsApplicationException

            windowsAppException = New WindowsApplicationException( _
                  String.Concat( _
                     "Une erreur est survenue durant la phase du test de la classe : " _
                     , Me.GetType().ToString()),
                     exp)
            windowsAppException.ErrorNumber = enuExceptionNumber.AU7x8207_Test_Error

            Trace.TraceError( _
                     String.Concat( _
                        "Error : ", _
                        windowsAppException.ToString() _
                        ) _
                     )

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw windowsAppException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

        ' Success also returns Ok, because the grade travels in result.Score rather than in the
        ' ReadyState.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes the exercise setup. In online mode it removes the rule, then renames and deletes the
    ''' target subfolder, removes the exercise view, and restores the user parameters and registry
    ''' values saved in userParams.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim tempReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim targetFolder As MSOutlook.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")


        Try

            tempReadyState = My.Component.TestComplete.CommonTasks()

            If Not tempReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' When CommonTasks stops the phase with ShowDialogAndWaitForManualAction, the
                ' registry values are left as they are; on any other non-Ok state they are
                ' restored before returning.
                If Not tempReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then

                    My.Component.TestComplete.RestoreRegistryValues(userParams)

                End If

                Return tempReadyState

            End If


            ' The rule is removed before its target folder is deleted, so the saved rule set is
            ' not left holding a rule aimed at a deleted folder.
            If (commonHelper.getAccountConnectionMode = Tools.Common.enuConnectionType.OnLine) Then
                deleteTechnimartRule(AuResources.GetStringValue("var_text"))
            End If

            Try
                ' A failed lookup is swallowed and leaves targetFolder as Nothing, so the rename
                ' and delete below are skipped.
                targetFolder = ApplicationManager.Application.GetNamespace("MAPI").GetFolderFromID(Me.initFolderId)
            Catch ex As Exception

            End Try


            If targetFolder IsNot Nothing Then

                ' Renaming to "JALRALOR_" plus the Deleted Items name gives the folder the
                ' second name Init searches for under the Inbox, so a copy left behind by
                ' deleteCompleteFolder is removed on the next Init.
                targetFolder.Name = "JALRALOR_" + ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MSOutlook.OlDefaultFolders.olFolderDeletedItems).Name
                jalralorManager.deleteCompleteFolder(targetFolder)

            End If

            ' User parameters are restored before the registry values, both from the userParams
            ' instance filled in PreInit.
            My.Component.TestComplete.RestoreParamUser(userParams)
            ' The exercise folder is found again through getJalralorExerciseFolder rather than
            ' taken from the jalralorFolder field, and its view is removed.
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(MSOutlook.OlDefaultFolders.olFolderInbox))

            My.Component.TestComplete.RestoreRegistryValues(userParams)

            ' When FinalTasks is not Ok its ReadyState is returned and the base TestComplete does
            ' not run.
            tempReadyState = My.Component.TestComplete.FinalTasks(Paths)

            If Not tempReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Return tempReadyState

            End If

        Catch exp As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw

        Catch exp As Exception

            Dim windowsAppException As WindowsApplicationException

            windowsAppException = New WindowsApplicationException( _
                  String.Concat( _
                     "Une erreur est survenue durant la phase du testcomplete de la classe : " _
                     , Me.GetType().ToString()),
                     exp)
            windowsAppException.ErrorNumber = enuExceptionNumber.AU7x8207_TestComplete_Error

            Trace.TraceError( _
                     String.Concat( _
                        "Error : ", _
                        windowsAppException.ToString() _
                        ) _
                     )

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw windowsAppException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Cette méthode supprime la règle JALRALOR
    ''' </summary>
    Private Sub deleteTechnimartRule(ruleName As String)

        ' Finds the rule by case-insensitive name, then removes it by its stored Name and saves
        ' the collection; nothing changes when no rule matches. Any exception is swallowed, so
        ' callers cannot tell whether the removal succeeded.
        TraceHelp.DebutTrace(Me.GetType().ToString(), _
                   "deleteJALRALORRule")

        Try
            Dim outlookRules As MSOutlook.Rules
            Dim tmpRule As MSOutlook.Rule

            outlookRules = ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRules

            ' getTechnimartRule fetches its own Rules collection; Remove and Save act on the
            ' collection fetched just above, matched through the rule's Name.
            tmpRule = getTechnimartRule(ruleName)

            If tmpRule IsNot Nothing Then

                outlookRules.Remove(tmpRule.Name)
                outlookRules.Save()

            End If
        Catch ex As Exception

        End Try



        TraceHelp.FinTrace(Me.GetType().ToString(), _
                 "deleteJALRALORRule")

    End Sub

    ''' <summary>
    ''' Cette fonction retourne la règle portant le nom indiqué si elle existe 
    ''' </summary>
    Private Function getTechnimartRule(ruleName As String) As MSOutlook.Rule

        ' Returns the first rule in the default store whose name matches ruleName with case
        ' ignored, or Nothing when none matches or reading the rules throws. Example: a rule whose
        ' name differs from ruleName only in letter case still matches, because both names are
        ' lowercased before the compare.
        TraceHelp.DebutTrace(Me.GetType().ToString(), _
                   "getJALRALORRule")

        Try

            Dim outlookRules As MSOutlook.Rules

            outlookRules = ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRules

            For Each tmpRule As MSOutlook.Rule In outlookRules

                If tmpRule.Name.ToLower() = ruleName.ToLower Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), _
                             "getJALRALORRule")

                    Return tmpRule
                End If

            Next

            TraceHelp.FinTrace(Me.GetType().ToString(), _
                     "getJALRALORRule")

            Return Nothing

        Catch ex As Exception

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Cette procédure crée une règle qui déplace les messages reçus vers le dossier cible
    ''' </summary>
    Private Sub createTechnimartRule(ruleName As String, targetFolder As MSOutlook.MAPIFolder, textBody As String)

        ' Builds a receive rule named ruleName that moves incoming messages to targetFolder,
        ' except messages whose body contains textBody, and saves it to the default store. Errors
        ' are swallowed, so a rule that failed to save shows up only through PreTest's hasRule
        ' check in online mode.
        TraceHelp.DebutTrace(Me.GetType().ToString(), _
                   "createJALRALORRule")

        Try

            Dim outlookRules As MSOutlook.Rules
            Dim newRule As MSOutlook.Rule
            Dim ruleAction As MSOutlook.MoveOrCopyRuleAction
            Dim exceptionConditionTitle As MSOutlook.TextRuleCondition

            outlookRules = ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRules
            newRule = outlookRules.Create(ruleName, MSOutlook.OlRuleType.olRuleReceive)

            'on prepare la creation de l'action
            ruleAction = newRule.Actions.MoveToFolder
            ruleAction.Enabled = True

            ruleAction.Folder = targetFolder

            exceptionConditionTitle = newRule.Exceptions.Body
            exceptionConditionTitle.Enabled = True
            ' TextRuleCondition.Text takes an array of strings; this single-element array makes
            ' textBody the only exception phrase.
            exceptionConditionTitle.Text = {textBody}

            outlookRules.Save()
        Catch ex As Exception

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), _
                 "createJALRALORRule")

    End Sub

    ''' <summary>
    ''' The phases DirectCast pioResources to the nested ResourceManager, starting in PreInit, so
    ''' this must be called before PreInit runs. The resource set is keyed by this class's type
    ''' name.
    ''' </summary>
    Public Overrides Sub SetResource(resourceAssembly As System.Reflection.Assembly)

        Me.pioResources = New ResourceManager(Me.GetType().Name, resourceAssembly)

    End Sub

#End Region

#Region "Subs et Classes"

    ''' <summary>
    ''' Extends the base resource manager with a connection mode that the phases assign and
    ''' HtmlQuery reads.
    ''' </summary>
    Public Class ResourceManager
        Inherits TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager

        Private eConnectionType As Tools.Common.enuConnectionType

        Public Sub New(typeName As String, resourceAssembly As System.Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub
        ''' <summary>
        ''' Chooses the query text by connection mode: Html_Query_NotConnection when ConnectionType
        ''' is 0, and Html_Query otherwise.
        ''' </summary>
        Public Overrides ReadOnly Property HtmlQuery As String
            Get
                If Me.ConnectionType = 0 Then
                    Return GetStringValue("Html_Query_NotConnection")
                End If
                Return Me.GetStringValue("Html_Query")
            End Get
        End Property
        Public Property ConnectionType As Tools.Common.enuConnectionType

            Get
                Return Me.eConnectionType
            End Get
            Set(value As Tools.Common.enuConnectionType)
                Me.eConnectionType = value
            End Set
        End Property

    End Class

#End Region

End Class
