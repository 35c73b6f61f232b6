' Drives one assigned unit through the lifecycle phases inherited from AssignedUnitModel. PreInit
' checks the environment and saves user and registry settings. Init copies a resource-named file
' and builds the Jalralor exercise folder under the Outlook Inbox. InitComplete applies a view and
' empties the working folder, PreTest checks the exercise is in its expected state, Test scores
' the current Outlook state, and TestComplete restores what PreInit saved. Each phase chains
' My.Component helpers that return a ReadyState, hands back the first one that is not Ok, and
' defers to the base implementation only when all pass; exceptions other than
' WindowsApplicationException are wrapped with a phase-specific number.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Outlook




Class AU7x8112
    Inherits AssignedUnitModel


#Region "Tools"


    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit and given to RestoreParamUser and
    ''' RestoreRegistryValues in TestComplete, so the restores receive the very object the saves
    ''' were handed; this field is the state that links the two ends of the cycle.
    ''' </summary>
    Private userParameters As New UserParameters
    ''' <summary>
    ''' Every phase asks this manager for the exercise folder again through
    ''' getJalralorExerciseFolder with the Inbox, rather than reusing the MAPIFolder found in Init.
    ''' </summary>
    Private jalralorManager As New JalralorFolderManager
    Private common As New Tools.Common
    ''' <summary>
    ''' Used only in Test, to find the options dialog window and read its print style and attachment
    ''' check box.
    ''' </summary>
    Private dialogBox As New DialogBox

#End Region

#Region "AssignedUnitModel Properties"
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Re-exposes the base Paths as Component.Paths so members such as SourceFilePath and
    ''' Workingfolder are reachable; DirectCast throws InvalidCastException if the base holds
    ''' another type, and the setter writes straight to the base property so both views share one
    ''' value.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(MyBase.Paths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region "Internal Enum"
    ''' <summary>
    ''' Each phase's wrapped exception carries one of these as ErrorNumber, so a logged error
    ''' identifies the phase it came from; the values must stay distinct from one another.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x8112_PreInit_Error = 74541743
        AU7x8112_Init_Error = 74541744
        AU7x8112_InitComplete_Error = 74541745
        AU7x8112_PreTest_Error = 74541746
        AU7x8112_Test_Error = 74541747
        AU7x8112_TestComplete_Error = 74541748
        AU7x8112_isCorrectMailsSelected_Error = 74541742
    End Enum
#End Region

#Region "Cycle States"


    ''' <summary>
    ''' Registry values are saved after the dialog-box check but before CommonTasks and the account
    ''' check, and user parameters only after isCorrectAccount passes, so TestComplete has both to
    ''' put back. Any non-Ok state is returned unchanged, and the base PreInit is reached only when
    ''' every step passed.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Dim readyState As AssignedUnit.ReadyState

        Try
            readyState = My.Component.PreInit.initAU(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            readyState = My.Component.PreInit.IsValidApplication()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            readyState = My.Component.PreInit.IsDialogBoxClosed()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            ' Not a ReadyState step: nothing is checked here, so this save can stop PreInit only
            ' by throwing.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            readyState = My.Component.ApplicationManager.IsPrinterExist()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            readyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Me.Paths)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            readyState = My.Component.PreInit.isCorrectAccount()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            My.Component.PreInit.SaveParamUser(userParameters)

            ' Opens an explorer on the Inbox, maximized, before FinalTasks; later phases read
            ' ActiveExplorer, and PreTest checks for one with hasExplorer.
            common.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)

            readyState = My.Component.PreInit.FinalTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception stays reachable as the inner exception of the wrapper, which
            ' gets the PreInit number.
            Dim appexc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                            Me.GetType.ToString(), ex)
            appexc.ErrorNumber = enuExceptionNumber.AU7x8112_PreInit_Error
            Trace.TraceError("Error : " + appexc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw appexc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        Return MyBase.PreInit()



    End Function

    ''' <summary>
    ''' Builds the exercise: copies one file into the working folder, creates the Jalralor folder
    ''' under the Inbox, fills it from Paths and shows it. InitComplete empties the working folder
    ''' afterwards, so anything needed from the copied file must be used in this phase.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim readyState As AssignedUnit.ReadyState
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Dim jalralorFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try
            'Tache a effectuer pour toutes les AU.
            readyState = My.Component.Init.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Return readyState
            End If


            'Copie des fichiers dans le repertoire Module.
            Dim folderInfos As New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.Workingfolder}
            ' Source and destination names come from the resource keys File_SourceName_1 and
            ' File_DestinationName_1; only this one pair is added to the list, so FileCopy handles
            ' a single file.
            fileInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            'Creation du dossier Jalralor et des elements.
            jalralorManager.createJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)
            ' The folder is looked up again from the same Inbox parent right after creation, and
            ' that lookup is what createJalralorItems and displayFolder receive.
            jalralorFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)
            jalralorManager.createJalralorItems(jalralorFolder, Paths)
            common.displayFolder(jalralorFolder)

            'Tache complementaire spécifique a l'AU.

            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim appexc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                            Me.GetType.ToString(), ex)
            appexc.ErrorNumber = enuExceptionNumber.AU7x8112_Init_Error
            Trace.TraceError("Error : " + appexc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw appexc
        Finally
            ' Runs on success and failure alike; only the local reference is cleared.
            fileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()


    End Function

    ''' <summary>
    ''' Finishes set-up once Init has built the folder: applies the JALRALOR message view sorted by
    ''' received date, empties the working folder, then runs FinalTasks(True), returning the first
    ''' non-Ok state.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Dim readyState As AssignedUnit.ReadyState

        Try
            'Tache a effectuer pour toutes les AU.
            readyState = My.Component.InitComplete.CommonTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return readyState
            End If
            ' The view goes on whatever folder the active explorer shows at this moment, not on a
            ' folder looked up by name; Init's displayFolder call runs before this phase.
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder, JalralorFolderManager.viewType.messageView, JalralorFolderManager.sort.byReceivedDate, True)
            ' Runs after Init has copied into the working folder and created the folder items from
            ' it.
            common.emptyTheFolder(Paths.Workingfolder)
            'Tache complementaire spécifique a l'AU.
            readyState = My.Component.InitComplete.FinalTasks(True)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim appexc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                            Me.GetType.ToString(), ex)
            appexc.ErrorNumber = enuExceptionNumber.AU7x8112_InitComplete_Error
            Trace.TraceError("Error : " + appexc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw appexc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")


        Return MyBase.InitComplete()


    End Function

    ''' <summary>
    ''' Confirms the starting state before the test: printer, an explorer on mail items, and a
    ''' Jalralor folder that exists, is active, holds the expected number of items and an item
    ''' tagged mail-2. The checks run in this order, so a missing folder is reported before its item
    ''' count.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Dim readyState As AssignedUnit.ReadyState
        Dim jalralorFolder As MAPIFolder = Nothing
        Try

            readyState = My.Component.ApplicationManager.IsPrinterExist()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            readyState = My.Component.PreTest.CommonTasks()

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            readyState = My.Component.PreTest.hasExplorer()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            My.Component.ApplicationManager.Activate(False)
            readyState = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer(), OlItemType.olMailItem)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            jalralorFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)
            readyState = My.Component.PreTest.FolderExists(jalralorFolder)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            readyState = My.Component.PreTest.isFolderActive(jalralorFolder)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            readyState = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(jalralorFolder)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            ' mail-2 is the same user property that isCorrectMailsSelected looks for during Test.
            readyState = My.Component.PreTest.hasCorrectItemInFolder("mail-2", jalralorFolder, True)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyState

            readyState = My.Component.PreTest.FinalTasks()
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim appexc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                            Me.GetType.ToString(), ex)
            appexc.ErrorNumber = enuExceptionNumber.AU7x8112_PreTest_Error
            Trace.TraceError("Error : " + appexc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw appexc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Checks the selection, then the options dialog window, then its print style, then its
    ''' attachment check box. Each failure sets Score 0 with a message picked by resource key and
    ''' still returns Ok, because a wrong state is a scored result rather than an error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' result is ByRef and replaced on entry, so any values the caller passed in are discarded.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            'VERIFICATION DU L'ETAT DES MAIL SELECTIONNE

            If isCorrectMailsSelected() = False Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ''Recuperation de la boite de dialogue contenant les options et verification de la présence de la case à cochée
            Dim dialogboxHwndWindow = dialogBox.getHwndWindow(My.Component.Resources.AuResources.GetStringValue("var_dialogboxnames"), True, 0, False, "")
            ' A handle of zero means the dialog named by var_dialogboxnames was not found,
            ' reported with Html_Response_A.
            If dialogboxHwndWindow.ToInt32() = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The print style is checked before the check box, so a wrong style reports
            ' Html_Response_C even if the box is also unticked.
            If Not dialogBox.isMemoPrintStyle(dialogboxHwndWindow, My.Component.Resources.AuResources.GetStringValue("var_printStyle")) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            If Not dialogBox.isCheckedOption(dialogboxHwndWindow, My.Component.Resources.AuResources.GetStringValue("var_attachmentCheckBox")) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the selection, dialog, style and check box checks have all passed.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim appexc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
                                            Me.GetType.ToString(), ex)
            appexc.ErrorNumber = enuExceptionNumber.AU7x8112_Test_Error
            Trace.TraceError("Error : " + appexc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw appexc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' If CommonTasks is not Ok, registry values are still restored before returning, except when
    ''' the state is ShowDialogAndWaitForManualAction, where they are left as they are; user
    ''' parameters and the view are not touched on that path.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Dim ReadyState As AssignedUnit.ReadyState

        Try
            'Tache a effectuer pour toutes les AU.
            ReadyState = My.Component.TestComplete.CommonTasks()
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then My.Component.TestComplete.RestoreRegistryValues(userParameters)
                Return ReadyState
            End If

            ' Order: user parameters, then the view on the exercise folder, then registry values,
            ' then FinalTasks with Paths.
            My.Component.TestComplete.RestoreParamUser(userParameters)
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox))
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            'Tache complementaire spécifique a l'AU.
            ReadyState = My.Component.TestComplete.FinalTasks(Paths)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ReadyState

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim appexc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                            Me.GetType.ToString(), ex)
            appexc.ErrorNumber = enuExceptionNumber.AU7x8112_TestComplete_Error
            Trace.TraceError("Error : " + appexc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw appexc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")


        Return MyBase.TestComplete()


    End Function

#End Region

#Region "Private Methodes"

    ''' <summary>
    ''' True only when exactly two items are selected in the active explorer, both are MailItem
    ''' objects whose Parent is a MAPIFolder with the exercise folder's FolderPath, ignoring case,
    ''' and at least one has a mail-2 user property. Selection is 1-based, so indexes 1 and 2 are
    ''' the two selected items.
    ''' </summary>
    Private Function isCorrectMailsSelected() As Boolean
        Dim jalralorFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "isCorrectMailsSelected")

        Try
            jalralorFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)

            'Verification : On doit avoir 2 mail selectionné dans la vue du dossier Jalralor.
            If (My.Component.ApplicationManager.Application.ActiveExplorer().Selection.Count <> 2) Then
                Return False
            End If


            'Verification : On doit avoir 2 mail;s selectionné.
            If Not (TypeOf (My.Component.ApplicationManager.Application.ActiveExplorer().Selection(1)) Is Microsoft.Office.Interop.Outlook.MailItem) Or _
               Not (TypeOf (My.Component.ApplicationManager.Application.ActiveExplorer().Selection(2)) Is Microsoft.Office.Interop.Outlook.MailItem) Then
                'Les deux items choisies doivent etre des mails.
                Return False
            End If

            'Verification : On doit avoir 2 mail;s dans le dossier Jalralor.
            If Not (TypeOf (CType(My.Component.ApplicationManager.Application.ActiveExplorer().Selection(1), Microsoft.Office.Interop.Outlook.MailItem).Parent) Is Microsoft.Office.Interop.Outlook.MAPIFolder) Or _
              Not (TypeOf (CType(My.Component.ApplicationManager.Application.ActiveExplorer().Selection(2), Microsoft.Office.Interop.Outlook.MailItem).Parent) Is Microsoft.Office.Interop.Outlook.MAPIFolder) Then

                Return False
            End If

            ' Paths that differ only in letter case match, because both sides pass through ToLower
            ' before the comparison.
            If CType(CType(My.Component.ApplicationManager.Application.ActiveExplorer().Selection(1), Microsoft.Office.Interop.Outlook.MailItem).Parent, Microsoft.Office.Interop.Outlook.MAPIFolder).FolderPath.ToLower() <> jalralorFolder.FolderPath.ToLower() Or _
               CType(CType(My.Component.ApplicationManager.Application.ActiveExplorer().Selection(2), Microsoft.Office.Interop.Outlook.MailItem).Parent, Microsoft.Office.Interop.Outlook.MAPIFolder).FolderPath.ToLower() <> jalralorFolder.FolderPath.ToLower() Then

                Return False
            End If


            'Les mails selectionnés doivent posseder les propriétés personnalisées adéquates.
            If CType(My.Component.ApplicationManager.Application.ActiveExplorer().Selection(1), Microsoft.Office.Interop.Outlook.MailItem).UserProperties("mail-2") Is Nothing And CType(My.Component.ApplicationManager.Application.ActiveExplorer().Selection(2), Microsoft.Office.Interop.Outlook.MailItem).UserProperties("mail-2") Is Nothing Then
                Return False
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "isCorrectMailsSelected")
            Throw
        Catch ex As Exception
            Dim appexc As New WindowsApplicationException("Une erreur est survenue durant la phase du isCorrectMailsSelected de la classe : " & _
                                            Me.GetType.ToString(), ex)
            appexc.ErrorNumber = enuExceptionNumber.AU7x8112_isCorrectMailsSelected_Error
            Trace.TraceError("Error : " + appexc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "isCorrectMailsSelected")
            Throw appexc
        Finally
            jalralorFolder = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "isCorrectMailsSelected")

        ' Reached only after every check above passed, since each failing check returns False
        ' early.
        Return True

    End Function

#End Region

End Class
