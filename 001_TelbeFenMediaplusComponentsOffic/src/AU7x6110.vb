' Runs one Outlook exercise through the plugin's lifecycle phases and scores whether a forward of
' a prepared mail is open. PreInit checks the Outlook session and saves registry and user settings
' into userParameters. Init copies the exercise file and builds and fills an exercise folder under
' the Inbox. InitComplete opens the item tagged "mail-1" maximized and keeps its subject in
' mailSubject. PreTest rechecks that folder, Test inspects the open forward window found through
' that subject, and TestComplete closes forward windows, removes the folder view and restores what
' PreInit saved. Each phase and both helpers wrap unexpected exceptions in a
' WindowsApplicationException carrying a number from enuExceptionNumber.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Common.Exceptions
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result.TestResult
''' <summary>
''' Holds state across the lifecycle calls, so the same instance must get PreInit before
''' TestComplete and InitComplete before Test.
''' </summary>
Friend Class AU7x6110
    Inherits AssignedUnitModel

#Region "Variables Globales"
    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit and read back by the Restore calls
    ''' in TestComplete, so both phases must share this instance.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Creates, finds and fills the exercise folder under the Inbox, and applies and deletes its
    ''' view.
    ''' </summary>
    Private jalralorManager As New Tools.JalralorFolderManager
    Private common As New Tools.Common
    ''' <summary>
    ''' Used only to look up the window handle of the mail opened in InitComplete.
    ''' </summary>
    Private dialogBox As New Tools.DialogBox
    ''' <summary>
    ''' Set in InitComplete from the live "mail-1" item and read by Test to build the forward
    ''' caption; while it is Nothing, lowercasing it in getForwardMailFromInspector throws and
    ''' surfaces as error 42506522.
    ''' </summary>
    Private mailSubject As String
#End Region

#Region "Constructors"
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#End Region

#Region "Properties"
    ''' <summary>
    ''' Narrows the base Paths to the Outlook component's Paths type; DirectCast throws
    ''' InvalidCastException if the base holds another type, and the setter writes straight to the
    ''' base so both views share one object.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Get
            Return DirectCast(MyBase.Paths(), TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            MyBase.Paths() = value
        End Set
    End Property
#End Region

#Region "Méthodes"
    '''<summary>
    ''' Libellés des exceptions internes à la classe des activités
    ''' <remarks>Leur valeur doit être unique sur l'ensemble des 'exceptions number' 
    ''' de l'activité</remarks>
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' The catch blocks assign these numbers as literals, not through the enum, so a change
        ''' here must be repeated at the matching ErrorNumber assignment.
        ''' </summary>
        AU7x6110_PreInit_Error = 42506515
        AU7x6110_Init_Error = 42506516
        AU7x6110_InitComplete_Error = 42506517
        AU7x6110_PreTest_Error = 42506518
        AU7x6110_Test_Error = 42506519
        AU7x6110_TestComplete_Error = 42506520
        AU7x6110_closeAllForwardWindow_Error = 42506521
        AU7x6110_getForwardMailFromInspector_Error = 42506522
    End Enum
#End Region

#Region "Overrides"
    ''' <summary>
    ''' Runs the readiness checks in a fixed order and returns the first non-Ok state unchanged,
    ''' skipping every later step; only when all pass does the base PreInit supply the returned
    ''' state.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Tâches standard
            Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            state = My.Component.PreInit.initAU(Resources)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            'Vérifier si l'application Outlook est valide
            state = My.Component.PreInit.IsValidApplication
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            'Vérifier si toutes les boites de dialogues sont fermées
            state = My.Component.PreInit.IsDialogBoxClosed
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            'Sauvegarder la valeur des clés de registre
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Tâches standard
            state = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            'Vérifier si l’application possède un compte valide
            state = My.Component.PreInit.isCorrectAccount
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            'Sauvegarder les paramètres utilisateur si ces derniers sont valides
            My.Component.PreInit.SaveParamUser(userParameters)

            'Tâches supplémentaires
            common.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderInbox, OutlookInterop.OlWindowState.olMaximized)

            'Tâches standard
            state = My.Component.PreInit.FinalTasks
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If
        Catch jalralorEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException
            jalralorEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = 42506515
            'Enregistrer l'erreur dans la trace
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw jalralorEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the base implementation supplies the returned state.
        Return MyBase.PreInit()
    End Function


    ''' <summary>
    ''' Copies the exercise file into the working folder, then creates, fills and shows the exercise
    ''' folder; a non-Ok CommonTasks returns before any of this happens.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFolder As OutlookInterop.MAPIFolder = Nothing
        TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim fInfo As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim sources, destinations As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try
            'Tout ce qui doit se faire à l’initialisation des activité|pages pour toutes les AU qui comportent du code
            Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            state = My.Component.Init.CommonTasks()
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If

            'Copy du fichier d'exercice dans le dossier Local
            sources = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' One source and destination pair: the file named by File_SourceName_1 in
            ' SourceFilePath is copied as File_DestinationName_1 into Workingfolder.
            sources.SourceFolder = Paths.SourceFilePath
            sources.DestinationFolder = Paths.Workingfolder

            fInfo = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            sources.FileInfosList.Add(fInfo)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(sources, False)

            'Créer le dossier Jalralor
            jalralorManager.createJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderInbox)

            ' The create call's result isn't used, so the folder is fetched again from its Inbox
            ' parent before createJalralorItems fills it using Paths.
            oFolder = jalralorManager.getJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderInbox)
            jalralorManager.createJalralorItems(oFolder, Paths)
            ' InitComplete applies its view to ActiveExplorer.CurrentFolder, so this display has
            ' to leave the exercise folder current.
            common.displayFolder(oFolder)

            'Tout ce qui doit se faire à la fin de l’Init()
            My.Component.Init.FinalTasks()
        Catch jalralorEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException
            jalralorEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = 42506516
            'Enregistrer l'erreur dans la trace
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw jalralorEx
        Finally
            ' Runs on every exit, including the early non-Ok return.
            sources = Nothing
            fInfo = Nothing
            destinations = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares the screen: discards stale forward windows, sets the folder view, opens "mail-1"
    ''' maximized, records its subject and window handle, then empties the working folder.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFolder As OutlookInterop.MAPIFolder = Nothing
        Dim oMail As OutlookInterop.MailItem = Nothing

        TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'tâches standard
            Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            state = My.Component.InitComplete.CommonTasks
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

            ' Discards forward windows of "mail-1" left open from an earlier run before the mail
            ' is shown again.
            closeAllForwardWindow()

            'Appliquer une vue qui affiche la colonne categorie dans le dossier "JALRALOR"
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, Tools.JalralorFolderManager.viewType.messageView, Tools.JalralorFolderManager.sort.byReceivedDate, True)

            'Get Dossier mail
            oFolder = jalralorManager.getJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderInbox)
            'Get Mail dans le dossier JALRALOR
            oMail = DirectCast(jalralorManager.getObjectTaggedFromFolder("mail-1", oFolder), OutlookInterop.MailItem)
            oMail.Display()
            oMail.GetInspector.Activate()
            oMail.GetInspector.WindowState = OutlookInterop.OlWindowState.olMaximized
            ' Taken from the live item rather than from resources, so Test matches the caption
            ' Outlook actually gives the forward window.
            mailSubject = oMail.Subject
            ' The handle is found by the inspector's caption, so the lookup must follow Display,
            ' which creates that window.
            My.Component.ApplicationManager.ActiveInspectorHandle = dialogBox.findHwndWindow(oMail.GetInspector.Caption, "rctrl_renwnd32")

            ' Removes the file copied in Init together with anything else left in the working
            ' folder.
            common.emptyTheFolder(Paths.Workingfolder)

            'tâches standard
            state = My.Component.InitComplete.FinalTasks
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If
        Catch jalralorEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException
            jalralorEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = 42506517
            'Enregistrer l'erreur dans la trace
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw jalralorEx
        Finally
            oFolder = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Rechecks, right before scoring, that Outlook has an explorer, that the exercise folder
    ''' exists with the expected item count and that "mail-1" is still in it; the first failing
    ''' check's state is returned as is.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFolder As OutlookInterop.MAPIFolder = Nothing
        Dim oMail As OutlookInterop.MailItem = Nothing

        TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'tâches standard 
            Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            state = My.Component.PreTest.CommonTasks()
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return state

            'vérifier si l'application est ouverte
            state = My.Component.PreTest.hasExplorer()
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return state
            'focus app
            My.Component.ApplicationManager.Activate(False)

            oFolder = jalralorManager.getJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderInbox)

            state = My.Component.PreTest.FolderExists(oFolder)
            ' FolderExists receives whatever getJalralorExerciseFolder returned, possibly
            ' Nothing. The item count and "mail-1" checks that follow assume that folder.
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return state

            'vérifier si nombre item ok
            state = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(oFolder)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return state

            'Vérifier si l'item contenant le forward existe
            state = My.Component.PreTest.hasCorrectItemInFolder("mail-1", oFolder, True)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return state

            'tâches standard
            state = My.Component.PreTest.FinalTasks
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch jalralorEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException
            jalralorEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = 42506518
            'Enregistrer l'erreur dans la trace
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw jalralorEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Assigns a fresh Result before anything else, so the caller holds a Result even when an
    ''' exception follows; every path that does not throw returns Ok, and the outcome lives in Score
    ''' and Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim mail As OutlookInterop.MailItem = Nothing
        Dim oMail As OutlookInterop.MailItem = Nothing

        TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' Finds an open forward window of the mail shown in InitComplete; with no matching
            ' window the score is 0 with Html_Response_A.
            mail = DirectCast(getForwardMailFromInspector(mailSubject), OutlookInterop.MailItem)

            If mail Is Nothing Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(EnuReadyState.Ok)
            End If


            ' Brings the forward window to the front before its attachments are read.
            mail.GetInspector.Activate()
            ' Iterate through the attachments in the Items collection 
            For Each attachment As OutlookInterop.Attachment In mail.Attachments
                ' The expected name takes two lookups: if "item-1" resolved to "mail-2", the value
                ' under "mail-2_property_subject" plus ".msg" is compared, both sides lowercased;
                ' an embedded Outlook item with that name scores 0 with Html_Response_B.
                If attachment.Type = OutlookInterop.OlAttachmentType.olEmbeddeditem And attachment.FileName.ToLower = My.Component.Resources.AuResources.GetStringValue(My.Component.Resources.AuResources.GetStringValue("item-1") & "_property_subject").ToLower & ".msg" Then
                    result.Score = 0
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(EnuReadyState.Ok)
                End If
            Next

            ' 100 only when a forward window exists and none of its attachments is that embedded
            ' item; other attachments don't change the score.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch jalralorEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException
            jalralorEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = 42506519
            'Enregistrer l'erreur dans la trace
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw jalralorEx
        Finally
            oMail = Nothing
            mail = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Undoes the exercise's changes: when CommonTasks is not Ok it may restore the registry and
    ''' returns; otherwise user parameters, forward windows, the folder view and the registry are
    ''' restored or removed in turn before FinalTasks.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'tâches standard 
            Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            state = My.Component.TestComplete.CommonTasks()
            'restaurer les clés de regitres modifiées

            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' ShowDialogAndWaitForManualAction leaves the registry as it is; any other non-Ok
                ' state restores it before returning.
                If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                'quitter à la moindre erreur 
                Return state
            End If

            'restaurer les paramètres utilisateur 
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Closes with discard, so an unsent forward still open is thrown away without a save
            ' prompt.
            closeAllForwardWindow()

            'Supprimer la vue créee pour afficher la colonne category dans le dossier "JALRALOR"
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderInbox))

            'restaurer les paramètres utilisateur du registre
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            'tâches standard
            My.Component.TestComplete.FinalTasks(Paths)

        Catch jalralorEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException
            jalralorEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = 42506520
            'Enregistrer l'erreur dans la trace
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw jalralorEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function
#End Region

    ''' <summary>
    ''' Closes each inspector whose caption starts, ignoring case, with the forward prefix, a space
    ''' and the "mail-1" subject from resources. It uses the resource subject rather than
    ''' mailSubject, so it works in InitComplete before that field is set.
    ''' </summary>
    Public Sub closeAllForwardWindow()
        TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "closeAllForwardWindow")
        Try
            ' Declared as Object, so Caption and Close are resolved by late binding at run time.
            Dim inspector As Object
            ' Walks the 1-based Inspectors collection from the end because each Close removes an
            ' entry; with three windows, closing number 2 would shift the old number 3 into place
            ' 2 and an upward loop would skip it.
            For inspectorIndex As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                inspector = My.Component.ApplicationManager.Application.Inspectors(inspectorIndex)
                ' With a prefix "FW" and a subject "Meeting", any caption beginning "fw meeting"
                ' matches.
                If (inspector.Caption.ToLower.StartsWith(My.Component.Resources.AuResources.GetStringValue("var_forwardCaption").ToLower & " " & My.Component.Resources.AuResources.GetStringValue("mail-1_property_subject").ToLower)) Then
                    inspector.Close(OutlookInterop.OlInspectorClose.olDiscard)
                End If
            Next
        Catch jalralorEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "closeAllForwardWindow")
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException
            jalralorEx = New WindowsApplicationException("Une erreur est survenue durant la phase du closeAllForwardWindow de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = 42506521
            'Enregistrer l'erreur dans la trace
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "closeAllForwardWindow")
            Throw jalralorEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "closeAllForwardWindow")
    End Sub

    ''' <summary>
    ''' Returns the current item of the first inspector whose caption starts, ignoring case, with
    ''' the forward prefix, a space and sSubject, provided that item is a MailItem; otherwise
    ''' returns Nothing.
    ''' </summary>
    Private Function getForwardMailFromInspector(ByVal sSubject As String) As Object

        Dim inspector As OutlookInterop.Inspector

        TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "getForwardMailFromInspector")
        Try
            For Each inspector In My.Component.ApplicationManager.Application.Inspectors
                If inspector.Caption.ToLower.StartsWith(My.Component.Resources.AuResources.GetStringValue("var_forwardCaption").ToLower & " " & sSubject.ToLower) Then
                    ' The type check lets Test DirectCast the result to MailItem without an
                    ' invalid cast; a matching window showing another item type is skipped and the
                    ' search goes on.
                    If TypeOf inspector.CurrentItem Is OutlookInterop.MailItem Then
                        Return inspector.CurrentItem
                    End If
                End If
            Next

        Catch jalralorEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getForwardMailFromInspector")
            Throw
        Catch ex As Exception
            Dim jalralorEx As WindowsApplicationException
            jalralorEx = New WindowsApplicationException("Une erreur est survenue durant la phase du getForwardMailFromInspector de la classe : " & Me.GetType.ToString, ex)
            jalralorEx.ErrorNumber = 42506522
            'Enregistrer l'erreur dans la trace
            Trace.TraceError("Error : " & jalralorEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getForwardMailFromInspector")
            Throw jalralorEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "getForwardMailFromInspector")
        ' Nothing tells Test that no forward window is open, which it scores as 0.
        Return Nothing
    End Function

End Class
