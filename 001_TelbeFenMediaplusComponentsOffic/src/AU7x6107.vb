' Runs one Outlook exercise through the lifecycle stages PreInit, Init, InitComplete, PreTest,
' Test and TestComplete, which share state through the fields below. PreInit checks the
' environment and stores registry values and Outlook user settings in userParameters, and Init
' copies two resource-named files into the working folder. InitComplete creates, saves and
' displays a mail carrying a "JALRALOR" user property and keeps its EntryID. PreTest and Test find
' that mail again through getObjectTaggedFromInspector with the same property name, and Test
' scores its attachments. TestComplete discards and deletes the mail, closes the copied files and
' restores the saved settings.
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.My.Component

Friend Class AU7x6107
    Inherits AssignedUnitModel

#Region "DeclarationVar"

    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser, and read back in TestComplete by
    ''' RestoreParamUser and RestoreRegistryValues, so the same instance must live from PreInit to
    ''' TestComplete.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Used in InitComplete to build the recipient list and in TestComplete to delete the items the
    ''' exercise created.
    ''' </summary>
    Private jalralorManager As New Tools.JalralorFolderManager
    Private common As New Tools.Common
    ''' <summary>
    ''' Used once, in InitComplete, to find the window handle of the new mail's inspector.
    ''' </summary>
    Private dialogBox As New Tools.DialogBox
    ''' <summary>
    ''' Empty until InitComplete saves the mail; TestComplete uses it to fetch that mail again from
    ''' the Drafts store, so TestComplete depends on InitComplete having run on this instance.
    ''' </summary>
    Private entryId As [String] = [String].Empty

#End Region

#Region "proprietés"

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Reads and writes go straight to MyBase.Paths, so the SourceFilePath and Workingfolder used
    ''' in Init, and the Paths given to CommonTasks and FinalTasks, are the base class values.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Get
            Return MyBase.Paths
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            MyBase.Paths = Value
        End Set
    End Property

#End Region

#Region "enumeration"

    ''' <summary>
    ''' Each stage sets its own number on the exception it wraps, so a logged error tells which
    ''' stage failed; the six values are consecutive, one per stage.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x6107_PreInit_Error = 42506494
        AU7x6107_Init_Error = 42506495
        AU7x6107_InitComplete_Error = 42506496
        AU7x6107_PreTest_Error = 42506497
        AU7x6107_Test_Error = 42506498
        AU7x6107_TestComplete_Error = 42506499
    End Enum

#End Region

#Region "méthodes"

#Region "Etape PreInit"

    ''' <summary>
    ''' Runs its checks in a fixed order and returns the first result that is not Ok, so a failed
    ''' check skips every later check and the saving of user settings.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            'Initialise les ressources de l'UM
            result = My.Component.PreInit.initAU(Me.Resources)
            ' initAU must succeed first, since the checks below read their values through the
            ' resources it prepares.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result
            'Vérifie la version d'Outlook
            result = My.Component.PreInit.IsValidApplication
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result
            'Vérifie si la fenetre d'Outlook est en cours de rendu 
            result = My.Component.PreInit.IsDialogBoxClosed()
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result
            'Vérification de la base de registre
            My.Component.PreInit.SaveRegistryValues(userParameters)
            'Vérifie la version de MediaPlus
            result = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            ' CommonTasks receives the process name from the resources together with Paths; it
            ' runs after SaveRegistryValues, so the registry values are stored even when this
            ' check fails.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result
            'Vérification du compte activé
            result = My.Component.PreInit.isCorrectAccount()
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result
            'Stoke les paramétres de l'utilisateur
            My.Component.PreInit.SaveParamUser(userParameters)
            ' Shows the Inbox in a maximized explorer; reached only after every check above
            ' returned Ok and the user settings were stored.
            common.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderInbox, OutlookInterop.OlWindowState.olMaximized)
            'Sauvegarde les dernières configurations de la machine pour preinit (ex : clés de base de registre, chemin de sauvegardes )
            result = My.Component.PreInit.FinalTasks()
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit") : Return result
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6107_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw newEx

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' When all steps return Ok, the base PreInit result is returned rather than the local one.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Etape Init"

    ''' <summary>
    ''' Copies two files named by resource keys from Paths.SourceFilePath to Paths.Workingfolder,
    ''' then refreshes the folder the active explorer is showing.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myObject As OutlookInterop.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim fichier As Client.Plugin.Base.Component.FileInfos
        Dim listeFichiers As Client.Plugin.Base.Component.FolderInfos
        Dim listeFichiersBis As Client.Plugin.Base.Component.FolderInfos
        Try
            'Common Tasks (check MP Version + Common Init)
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init") : Return result
            End If
            'Copie des objets
            listeFichiers = New Client.Plugin.Base.Component.FolderInfos

            ' Source and destination folders are set once for the whole list, so both files go
            ' from the same folder to the same folder.
            listeFichiers.SourceFolder = Paths.SourceFilePath
            listeFichiers.DestinationFolder = Paths.Workingfolder

            ' The destination name File_DestinationName_1 is also the attachment name that Test
            ' accepts and the first file TestComplete closes.
            fichier = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            listeFichiers.FileInfosList.Add(fichier)

            fichier = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_2"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_2"))
            listeFichiers.FileInfosList.Add(fichier)

            Client.Plugin.Base.Component.FileSystem.FileCopy(listeFichiers, False)
            ' Shows the current folder of the active explorer again once the copy is done.
            common.displayFolder(ApplicationManager.Application.ActiveExplorer().CurrentFolder)
            'Common Tasks 2nd partie
            My.Component.Init.FinalTasks()

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6107_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw newEx
        Finally
            ' Clears the locals on every path, including after a rethrow.
            listeFichiers = Nothing
            fichier = Nothing
            listeFichiersBis = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "Etape InitComplete"

    ''' <summary>
    ''' Creates the exercise mail, tags it, saves it, stores its EntryID and opens it maximized, and
    ''' it records the inspector window handle for later steps.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim msgMail As OutlookInterop.MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            'Common Tasks 
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete") : Return result
            End If
            'Créer le mail
            msgMail = ApplicationManager.Application.CreateItem(OutlookInterop.OlItemType.olMailItem)
            msgMail.Body = My.Component.Resources.AuResources.GetStringValue("var_mailbody")
            msgMail.Subject = My.Component.Resources.AuResources.GetStringValue("var_subject")
            ' The recipient string is built by jalralorManager from the resource value
            ' "mail-5_property_from".
            msgMail.To = jalralorManager.getUserNames(My.Component.Resources.AuResources.GetStringValue("mail-5_property_from"))
            ' This text user property named "JALRALOR" is the same name that PreTest, Test and
            ' TestComplete pass to getObjectTaggedFromInspector.
            msgMail.UserProperties.Add("JALRALOR", OutlookInterop.OlUserPropertyType.olText)
            'sauvegarde
            msgMail.Save()
            'Mémorisation de l'entryId
            entryId = msgMail.EntryID
            ' Save comes before this line so that EntryID, read just above, is already set when
            ' the mail is shown.
            msgMail.Display()
            'Activation de l'inspecteur
            msgMail.GetInspector.Activate()
            msgMail.GetInspector.WindowState = OutlookInterop.OlWindowState.olMaximized
            ' Stocke le handle de la fenetre qui vient d'être créee
            ApplicationManager.ActiveInspectorHandle = dialogBox.findHwndWindow(msgMail.GetInspector.Caption, "rctrl_renwnd32")
            'Common Tasks 2nd partie
            result = My.Component.InitComplete.FinalTasks
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete") : Return result
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6107_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw newEx
        Finally
            msgMail = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "Etape PreTest"

    ''' <summary>
    ''' Makes sure an explorer exists, brings the application forward and maximizes the inspector of
    ''' the tagged mail before the test starts.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myObject As OutlookInterop.MAPIFolder = Nothing
        Dim msgMail As OutlookInterop.MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            'Common Tasks 
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If
            result = My.Component.PreTest.hasExplorer()
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' Activates the application, passing False, before the tagged mail is looked up.
            ApplicationManager.Activate(False)
            'Set Office Component Object
            msgMail = common.getObjectTaggedFromInspector("JALRALOR", OutlookInterop.OlItemType.olMailItem)

            ' The mail found by tag goes to isObjectOpened, and any result that is not Ok returns
            ' before its inspector is used.
            result = My.Component.PreTest.isObjectOpened(msgMail)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If
            ' Activation de l'inspecteur d'outlook
            msgMail.GetInspector.Activate()
            msgMail.GetInspector.WindowState = OutlookInterop.OlWindowState.olMaximized

            'Common Tasks 2nd partie
            result = My.Component.PreTest.FinalTasks
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return result
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6107_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw newEx
        Finally
            msgMail = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Etape Test"

    ''' <summary>
    ''' Writes the grade into the ByRef result and returns Ok readiness for every grade, so a wrong
    ''' answer shows up as Score 0 and never as a failed stage.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim msgMail As OutlookInterop.MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' A new Result replaces whatever the caller passed, so no score or message from an earlier
        ' run is kept.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            'Récupérer le mail qui était en cours d'édition
            msgMail = common.getObjectTaggedFromInspector("JALRALOR", OutlookInterop.OlItemType.olMailItem)
            'Vérification du nombre de pièces jointes du mail
            If msgMail.Attachments.Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Vérification du nombre total de pièces jointes
            If msgMail.Attachments.Count > 1 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Vérification du PJ Tag NIS dans le mail
            If msgMail.Attachments.Item(1).FileName.ToLower <> My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1").ToLower Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only with exactly one attachment whose name matches File_DestinationName_1,
            ' the one case that scores 100.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6107_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw newEx
        Finally
            msgMail = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
        ' Returns Ok directly without calling the base Test.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "Etape TestComplete"

    ''' <summary>
    ''' Undoes the exercise: it restores user settings, discards and deletes the mail, closes the
    ''' two copied files, restores the registry and runs the final cleanup with Paths.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myObject As OutlookInterop.MAPIFolder = Nothing
        Dim msgMail As OutlookInterop.MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks
            ' When CommonTasks is not Ok, the registry is still restored unless the state is
            ' ShowDialogAndWaitForManualAction, and the result is then returned without further
            ' cleanup.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return result
            End If
            'paramétre Outlook
            My.Component.TestComplete.RestoreParamUser(userParameters)
            'Get Office Component Object
            msgMail = common.getObjectTaggedFromInspector("JALRALOR", OutlookInterop.OlItemType.olMailItem)

            'fermer le mail
            If Not msgMail Is Nothing Then
                ' olDiscard closes the open inspector without saving any edits made during the
                ' test.
                msgMail.Close(OutlookInterop.OlInspectorClose.olDiscard)
            End If

            ' Fetches the mail by the EntryID kept in InitComplete, using the store of the default
            ' Drafts folder, where the saved mail is looked for.
            msgMail = common.getItemFromId(entryId, ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderDrafts).StoreID)

            'Supprimer les Items d'Outlook créés par l'AU
            jalralorManager.deleteCompleteItem(msgMail, "JALRALORMail107")

            ' Files are closed by their destination names; a failure here returns early, so the
            ' registry restore and FinalTasks below are skipped.
            result = My.Component.TestComplete.CloseFile(My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            result = My.Component.TestComplete.CloseFile(My.Component.Resources.AuResources.GetStringValue("File_DestinationName_2"))
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            'Restore Registry
            My.Component.TestComplete.RestoreRegistryValues(userParameters)
            'Common Tasks (Delete Files + Delete Reg Key)
            My.Component.TestComplete.FinalTasks(Paths)
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6107_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' When every step succeeds, the base TestComplete result is returned.
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

End Class
