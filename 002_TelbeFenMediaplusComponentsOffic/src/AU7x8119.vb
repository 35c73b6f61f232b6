' Drives one Outlook contacts exercise through the plugin's assigned-unit lifecycle. PreInit
' checks the environment and saves user settings, and Init builds an exercise contacts folder with
' three colored categories and tagged contacts. InitComplete applies the JALRALOR view, and
' PreTest checks the starting state. Test grades the category assignments, and TestComplete clears
' and deletes the exercise and restores settings. Each phase hands shared steps to the matching
' My.Component helper and returns the first ReadyState that is not Ok; otherwise every phase
' except Test ends by calling the base implementation. A WindowsApplicationException passes
' through unchanged, while any other exception is wrapped with this class's phase-specific error
' number.
Imports System
Imports Microsoft.VisualBasic
Imports System.Diagnostics
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions

Friend Class AU7x8119
    Inherits AssignedUnitModel

    '-----------------------------------------------------------------------------
    ' Déclaration des variables
    '-----------------------------------------------------------------------------
    Dim savedUserParameters As UserParameters = New UserParameters()
    ''' <summary>
    ''' Creates, finds, fills, views and deletes the exercise folder. Every lookup in this class
    ''' passes olFolderContacts, so the key used in Init must stay the same as the one used in
    ''' PreTest, Test and TestComplete.
    ''' </summary>
    Dim jalralorManager As JalralorFolderManager = New JalralorFolderManager()
    ''' <summary>
    ''' Brings up the Contacts explorer maximized in PreInit and shows the exercise folder in the
    ''' explorer in Init.
    ''' </summary>
    Dim commonTools As Tools.Common = New Tools.Common()
    Dim dialogBoxTool As Tools.DialogBox = New Tools.DialogBox()

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the base storage, so this property and the base one always hold the same
    ''' value. It feeds PreInit.CommonTasks, the folder infos and item creation in Init, and
    ''' TestComplete.FinalTasks.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return MyBase.Paths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

    ''' <summary>
    ''' Each value is set as ErrorNumber on the WindowsApplicationException that the matching method
    ''' throws when it wraps an unexpected exception; exceptions already of that type keep their own
    ''' number.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x8119_PreInit_Error = 74541793
        AU7x8119_Init_Error = 74541794
        AU7x8119_InitComplete_Error = 74541795
        AU7x8119_PreTest_Error = 74541796
        AU7x8119_Test_Error = 74541797
        AU7x8119_TestComplete_Error = 74541798
        AU7x8119_OtherChangesCategory_Error = 74541791
        AU7x8119_hasCategory_Error = 74541792
    End Enum

    '-----------------------------------------------------------------------------
    'Déclenchée lors du PréInit
    '-----------------------------------------------------------------------------
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Dim currentReadyState As AssignedUnit.ReadyState
        Try
            ' The checks run in a fixed order, and the first non-Ok state is returned at once, so
            ' a failed check means the later steps, including both settings saves, never run.
            currentReadyState = My.Component.PreInit.initAU(Resources)
            If currentReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadyState
            End If

            currentReadyState = My.Component.PreInit.IsValidApplication
            If currentReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadyState
            End If

            currentReadyState = My.Component.PreInit.IsDialogBoxClosed
            If currentReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadyState
            End If

            ' Registry values are captured before CommonTasks runs. TestComplete passes this same
            ' object to RestoreRegistryValues, even on its early-return failure path.
            My.Component.PreInit.SaveRegistryValues(savedUserParameters)

            currentReadyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If currentReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadyState
            End If

            currentReadyState = My.Component.PreInit.isCorrectAccount
            If currentReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadyState
            End If

            ' User parameters are saved only after the account check passes. TestComplete restores
            ' them with RestoreParamUser only when its own CommonTasks returns Ok.
            My.Component.PreInit.SaveParamUser(savedUserParameters)

            'affiche le dossier contact pour voir coté office
            commonTools.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            ' The Contacts explorer has just been maximized so the Outlook side is visible; a
            ' non-Ok state from FinalTasks is returned in place of the base PreInit result.
            currentReadyState = My.Component.PreInit.FinalTasks
            If currentReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return currentReadyState
            End If

        Catch PrIex As WindowsApplicationException
            ' Exceptions already of the plugin type are rethrown with their stack and error number
            ' intact; only other exceptions are wrapped below.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch prEx As Exception
            ' The caught exception becomes the inner exception, so the trace line written next
            ' records the full chain.
            Dim PrNEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString, prEx)
            PrNEx.ErrorNumber = enuExceptionNumber.AU7x8119_PreInit_Error
            Trace.TraceError("Error : " + PrNEx.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw PrNEx

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when every check returned Ok; the base implementation then supplies the
        ' ReadyState.
        Return MyBase.PreInit()
    End Function

    '-----------------------------------------------------------------------------
    'Déclenchée lors de l'Initialisation (donc dans Outlook)
    '-----------------------------------------------------------------------------
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim outlookFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Dim currentReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Try

            ' Only this step's ReadyState can end Init early; the later calls can interrupt it
            ' only by throwing.
            currentReadyState = My.Component.Init.CommonTasks()

            If currentReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Return currentReadyState
            End If

            Dim infosTaskFiles As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            infosTaskFiles.SourceFolder = Paths.SourceFilePath
            infosTaskFiles.DestinationFolder = Paths.Workingfolder

            ' The folder is created and then fetched by the same Contacts key. PreTest, Test and
            ' TestComplete repeat this lookup instead of keeping the reference.
            jalralorManager.createJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts)
            outlookFolder = jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts)

            'Création des catégories
            For categoryIndex = 3 To 1 Step -1
                ' Runs for 3, 2, 1 and skips any category already in the default store, so an
                ' existing category keeps its current color. The name lookup is expected to give
                ' Nothing when the category is absent.
                If Not My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.Categories(My.Component.Resources.AuResources.GetStringValue("category_name_" & categoryIndex.ToString)) Is Nothing Then
                    Continue For
                End If

                ' Index 1 is created red, 2 green and 3 blue. Each creation is followed by a 100
                ' ms pause, which the Continue For above skips for categories already present.
                If categoryIndex = 1 Then
                    My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.Categories.Add(My.Component.Resources.AuResources.GetStringValue("category_name_" & categoryIndex.ToString), Microsoft.Office.Interop.Outlook.OlCategoryColor.olCategoryColorRed)
                End If

                If categoryIndex = 2 Then
                    My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.Categories.Add(My.Component.Resources.AuResources.GetStringValue("category_name_" & categoryIndex.ToString), Microsoft.Office.Interop.Outlook.OlCategoryColor.olCategoryColorGreen)
                End If

                If categoryIndex = 3 Then
                    My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.Categories.Add(My.Component.Resources.AuResources.GetStringValue("category_name_" & categoryIndex.ToString), Microsoft.Office.Interop.Outlook.OlCategoryColor.olCategoryColorBlue)
                End If

                'Pause pour bien fermer/ouvrir Outlook entre les créations
                System.Threading.Thread.Sleep(100)
            Next

            ' The three categories are in the store before the tagged contacts are created from
            ' Paths; PreTest later looks for contact-9 through contact-16 in this folder.
            jalralorManager.createJalralorItems(outlookFolder, Paths)
            ' Turns on the folder's address-book display before the folder is shown in the
            ' explorer.
            outlookFolder.ShowAsOutlookAB = True

            'Affichage du dossier pour rendre visible coté Outlook
            commonTools.displayFolder(outlookFolder)

            My.Component.Init.FinalTasks()

        Catch canInitEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch initEx As Exception
            Dim initNEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, initEx)
            initNEx.ErrorNumber = enuExceptionNumber.AU7x8119_Init_Error
            Trace.TraceError("Error : " + initNEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw initNEx

        Finally

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        ' Reached only if CommonTasks was Ok and nothing threw.
        Return MyBase.Init()
    End Function

    '-----------------------------------------------------------------------------
    'Déclenchée après le Init
    ' Applique la vue au dossier courant
    '-----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Dim currentReadyState As AssignedUnit.ReadyState
        Try
            ' A non-Ok state returns before the view is applied, so the JALRALOR view is then
            ' never set on the folder.
            currentReadyState = My.Component.InitComplete.CommonTasks
            If currentReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return currentReadyState
            End If

            ' The view name "JALRALOR" must match the name that PreTest checks with
            ' isCurrentViewActive. The view is applied to the explorer's current folder, which
            ' displayFolder in Init made the exercise folder.
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder, JalralorFolderManager.viewType.contactListView, JalralorFolderManager.sort.byCategory, False)

            ' The view just applied is a contact list sorted by category. FinalTasks is called
            ' with True, and a non-Ok state from it is returned in place of the base InitComplete
            ' result.
            currentReadyState = My.Component.InitComplete.FinalTasks(True)
            If currentReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return currentReadyState
            End If

        Catch initcompEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch icomEx As Exception
            Dim initcompNEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, icomEx)
            initcompNEx.ErrorNumber = enuExceptionNumber.AU7x8119_InitComplete_Error
            Trace.TraceError("Error : " + initcompNEx.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw initcompNEx

        Finally

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    '-----------------------------------------------------------------------------
    ' PreTest
    '-----------------------------------------------------------------------------
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim currentReadyState As AssignedUnit.ReadyState
        Dim outlookFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim MessageContent As New V1.Forms.MessageBoxContent

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try

            ' Each check returns at the first non-Ok state, so every later check assumes the
            ' earlier ones passed. For example, the folder checks assume the active explorer shows
            ' contact items.
            currentReadyState = My.Component.PreTest.CommonTasks
            If currentReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadyState
            End If

            'Active la fenetre de l'application
            currentReadyState = My.Component.PreTest.hasExplorer
            If currentReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadyState
            End If
            My.Component.ApplicationManager.Activate(False)

            currentReadyState = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer(), Microsoft.Office.Interop.Outlook.OlItemType.olContactItem)
            If currentReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadyState
            End If

            ' Fetched again by the Contacts key; FolderExists runs first so that the following
            ' checks get a folder that exists.
            outlookFolder = jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts)

            currentReadyState = My.Component.PreTest.FolderExists(outlookFolder)
            If currentReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadyState
            End If

            currentReadyState = My.Component.PreTest.isFolderActive(outlookFolder)
            If currentReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadyState
            End If

            currentReadyState = My.Component.PreTest.isCurrentViewActive("JALRALOR", Microsoft.Office.Interop.Outlook.OlViewType.olTableView, outlookFolder)
            If currentReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadyState
            End If

            ' The item count is checked before the single tags; then contact-9 through contact-16,
            ' eight items, are each confirmed by tag.
            currentReadyState = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(outlookFolder)
            If currentReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadyState
            End If

            For itemIndex = 9 To 16
                currentReadyState = My.Component.PreTest.hasCorrectItemInFolder("contact-" + itemIndex.ToString, outlookFolder, True)
                If currentReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Return currentReadyState
                End If
            Next

            For itemIndex = 1 To 3
                ' All three categories created in Init must still be in the store; if the user
                ' removed any of them, PreTest stops with that check's state.
                currentReadyState = My.Component.PreTest.hasStillCategory(My.Component.Resources.AuResources.GetStringValue("category_name_" & itemIndex.ToString))
                If currentReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Return currentReadyState
                End If
            Next

            currentReadyState = My.Component.PreTest.FinalTasks
            If currentReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return currentReadyState
            End If

        Catch pretestEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch preEx As Exception
            Dim initPNEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString, preEx)
            initPNEx.ErrorNumber = enuExceptionNumber.AU7x8119_PreTest_Error
            Trace.TraceError("Error : " + initPNEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw initPNEx

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    '-----------------------------------------------------------------------------
    'Test
    '-----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Grades the exercise only through result. Every path that does not throw returns an Ok
        ' ReadyState, and the base Test is not called.
        Dim myContact As Microsoft.Office.Interop.Outlook.ContactItem = Nothing
        Dim myContact2 As Microsoft.Office.Interop.Outlook.ContactItem = Nothing
        Dim outlookFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        ' A new result replaces the caller's object before any check, so if an exception follows,
        ' the caller holds this new instance with no score set by this method.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Try

            outlookFolder = jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts)
            ' Contacts 9 to 14 are checked first. Any difference there scores 0 with
            ' Html_Response_A before contacts 15 and 16 are read.
            If otherChangesCategory(outlookFolder) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            myContact = jalralorManager.getObjectTaggedFromFolder("contact-15", outlookFolder)
            myContact2 = jalralorManager.getObjectTaggedFromFolder("contact-16", outlookFolder)
            ' Or, not OrElse, evaluates both sides, so both contacts' categories are read even
            ' when the first is Nothing; either one missing scores 0 with Html_Response_SRF.
            If myContact.Categories Is Nothing Or myContact2.Categories Is Nothing Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Or again runs both hasCategory calls, and the Nothing check above keeps hasCategory
            ' from splitting a null string. Example: contact-15 with "X; " plus category 3 passes,
            ' while contact-16 with only "X" scores 0.
            If Not hasCategory(myContact) Or Not hasCategory(myContact2) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when contacts 9 to 12 hold exactly category 1, 13 and 14 hold exactly
            ' category 2, and 15 and 16 each include category 3.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch initcompEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch icomEx As Exception
            Dim initcompNEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString, icomEx)
            initcompNEx.ErrorNumber = enuExceptionNumber.AU7x8119_Test_Error
            Trace.TraceError("Error : " + initcompNEx.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw initcompNEx

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Test")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    '-----------------------------------------------------------------------------
    'Déclenchée lors de la fermeture
    '-----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Dim currentReadyState As AssignedUnit.ReadyState
        Dim outlookFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        Try

            ' When CommonTasks asks to show a dialog and wait for manual action, the method
            ' returns without restoring anything, so the saved settings stay for a later call. Any
            ' other non-Ok state restores the registry values, but not the user parameters, before
            ' returning.
            currentReadyState = My.Component.TestComplete.CommonTasks()
            If currentReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If currentReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(savedUserParameters)
                End If
                Return currentReadyState
            End If

            ' User parameters are restored here; the registry values are restored only after the
            ' folder cleanup below.
            My.Component.TestComplete.RestoreParamUser(savedUserParameters)

            outlookFolder = jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts)
            ' A missing folder skips the category clearing, but the view and folder deletions
            ' below still run.
            If Not outlookFolder Is Nothing Then
                'effacer les catégories des éléments du dossier
                For Each element In outlookFolder.Items
                    ' Only contact items are changed; other item types in the folder are left as
                    ' they are. Setting an empty string removes every category from the contact.
                    If TypeOf element Is Microsoft.Office.Interop.Outlook.ContactItem Then
                        DirectCast(element, Microsoft.Office.Interop.Outlook.ContactItem).Categories = String.Empty
                    End If
                Next
                ' The reference is dropped before deleteJalralorExerciceFolders removes the
                ' folder.
                outlookFolder = Nothing
            End If

            'supprimer les items et la vue du dossier JALRALOR / Exercices
            jalralorManager.deleteJalralorView(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts))
            ' The view deletion is given the default Contacts folder itself rather than the
            ' exercise folder, and it runs before the exercise folders are deleted.
            jalralorManager.deleteJalralorExerciceFolders(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts)

            My.Component.TestComplete.RestoreRegistryValues(savedUserParameters)
            ' FinalTasks receives the shadowed Paths; a non-Ok state from it is returned in place
            ' of the base TestComplete result.
            currentReadyState = My.Component.TestComplete.FinalTasks(Paths)
            If currentReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return currentReadyState
            End If

        Catch testcompEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch tcomEx As Exception
            Dim testcompNEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString, tcomEx)
            testcompNEx.ErrorNumber = enuExceptionNumber.AU7x8119_TestComplete_Error
            Trace.TraceError("Error : " + testcompNEx.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw testcompNEx

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    '----------------------------------------------------------------------------
    'Function : otherChangesCategory
    'Purpose  : vérifie qu'il n'y a pas d'autres catégories de mises pour les contacts
    '----------------------------------------------------------------------------
    'Parameters :
    '    - ofolder : dossier des contacts
    'Return : 
    '      - Boolean
    '----------------------------------------------------------------------------
    Private Function otherChangesCategory(ByVal ofolder As Microsoft.Office.Interop.Outlook.MAPIFolder) As Boolean
        Dim myContact As Microsoft.Office.Interop.Outlook.ContactItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "otherChangesCategory")
        Try
            ' Returns True at the first contact among 9 to 14 whose category string is missing or
            ' is not exactly the expected name. Contacts 9 to 12 must equal category_name_1, and
            ' 13 and 14 must equal category_name_2. Because the whole string is compared,
            ' contact-9 holding category 1 plus category 3 counts as a change.
            For itemIndex = 9 To 12
                myContact = jalralorManager.getObjectTaggedFromFolder("contact-" & itemIndex.ToString, ofolder)
                ' A contact with no category list counts as a change, and this check comes before
                ' the comparison.
                If myContact.Categories Is Nothing Then Return True

                If myContact.Categories <> My.Component.Resources.AuResources.GetStringValue("category_name_1") Then Return True
            Next
            For itemIndex = 13 To 14
                myContact = jalralorManager.getObjectTaggedFromFolder("contact-" & itemIndex.ToString, ofolder)
                If myContact.Categories Is Nothing Then Return True

                If myContact.Categories <> My.Component.Resources.AuResources.GetStringValue("category_name_2") Then Return True
            Next
            ' False only when all six contacts match exactly; contacts 15 and 16 are not checked
            ' here.
            Return False

        Catch canInitEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "otherChangesCategory")
            Throw

        Catch initEx As Exception
            ' Wrapping here means Test's first catch sees a WindowsApplicationException and
            ' rethrows it unchanged, so the caller gets OtherChangesCategory_Error rather than
            ' Test_Error.
            Dim initNEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du otherChangesCategory de la classe : " + Me.GetType().ToString, initEx)
            initNEx.ErrorNumber = enuExceptionNumber.AU7x8119_OtherChangesCategory_Error
            Trace.TraceError("Error : " + initNEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "otherChangesCategory")
            Throw initNEx
        End Try
    End Function

    '----------------------------------------------------------------------------
    'Function : hasCategory
    'Purpose  : vérifie qu'un contact a la troisième catégorie
    '----------------------------------------------------------------------------
    'Parameters : 
    '    - oContact : contact à vérifier
    'Return : 
    '      - Boolean
    '----------------------------------------------------------------------------
    Private Function hasCategory(ByVal oContact As Microsoft.Office.Interop.Outlook.ContactItem) As Boolean
        TraceHelp.DebutTrace(Me.GetType().ToString, "hasCategory")
        Try
            ' Splits the category string on semicolons and trims each entry before an exact
            ' comparison with category_name_3, so a name after "; " still matches. An empty string
            ' yields one empty entry and returns False. Categories must not be Nothing; Test
            ' checks this before calling.
            Dim contactCategories As String() = oContact.Categories.Split(";")
            For itemIndex = 0 To (contactCategories.Length - 1)
                If contactCategories(itemIndex).Trim = My.Component.Resources.AuResources.GetStringValue("category_name_3") Then
                    Return True
                End If
            Next
            Return False

        Catch canInitEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "hasCategory")
            Throw

        Catch initEx As Exception
            ' As with otherChangesCategory, Test rethrows this exception unchanged, so
            ' hasCategory_Error is the number the caller sees.
            Dim initNEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du hasCategory de la classe : " + Me.GetType().ToString, initEx)
            initNEx.ErrorNumber = enuExceptionNumber.AU7x8119_hasCategory_Error
            Trace.TraceError("Error : " + initNEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "hasCategory")
            Throw initNEx
        End Try
    End Function

End Class
