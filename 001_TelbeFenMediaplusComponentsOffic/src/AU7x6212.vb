' Sets up, grades and cleans up an Outlook exercise in which a mail containing the text
' "enibookmark" has to be saved as a template and a new mail opened from it. PreInit, Init and
' InitComplete prepare the session: they save user settings and the registry "Namespaces" value,
' then open a generated mail and record its EntryID and creation time. Test then checks the
' template file, the closing of that mail and an open bookmarked mail, in that order. TestComplete
' restores what PreInit saved and removes what the exercise created. The fields carry that state
' between the phases, so the phases must run in sequence.
Imports System
Imports System.Diagnostics
Imports System.Globalization
Imports Microsoft.Win32
Imports System.Collections.Generic
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Office
Imports Microsoft.Office.Interop
Imports System.IO
Imports System.Runtime.InteropServices
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Outl = Microsoft.Office.Interop.Outlook
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

''' <summary>
''' Each lifecycle override follows the same pattern: it calls the component's CommonTasks step
''' first, returns any non-Ok ReadyState at once, runs its own work, and calls the base
''' implementation only on full success.
''' </summary>
Friend Class AU7x6212 : Inherits AssignedUnitModel

#Region "Variables"

    ''' <summary>
    ''' Holds user settings and the captured "Namespaces" registry value from PreInit until
    ''' TestComplete writes them back.
    ''' </summary>
    Private userParameters As UserParameters = New UserParameters()
    Private jalralorManager As JalralorFolderManager = New JalralorFolderManager()
    Private commonTools As Tools.Common = New Tools.Common()
    ''' <summary>
    ''' EntryID of the mail created and saved in InitComplete. TestComplete uses it to find and
    ''' delete that item in the Drafts store.
    ''' </summary>
    Private initEntryId As String = String.Empty
    ''' <summary>
    ''' Creation time of that mail. isCorrectTemplate uses it to reject template files created
    ''' earlier, and findInitMail uses it to recognise the mail.
    ''' </summary>
    Private initDate As DateTime
    Private dialogBox As DialogBox = New DialogBox()
    Private entryId As String = String.Empty
    ''' <summary>
    ''' EntryIDs of the mails that were open when InitComplete ran. TestComplete leaves these open
    ''' and closes every other non-bookmarked mail.
    ''' </summary>
    Private initMailIdList As List(Of String) = New List(Of String)

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' The empty Guid is returned as this unit's identifier.
            Return System.Guid.Empty
        End Get
    End Property

    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Get
            ' Re-types the base Paths as the Outlook component's Paths, which gives access to
            ' Workingfolder, SourceFilePath and TemplateFolder.
            Return DirectCast(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Runs the pre-initialisation checks in a fixed order and stops at the first one that fails.
    ''' Registry values and user parameters are saved before the account check and before the
    ''' Namespaces value is removed. Unexpected exceptions are wrapped with the PreInit error
    ''' number.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim result As ReadyState
            result = My.Component.PreInit.initAU(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' The working folder is emptied only after the component resources load and the
            ' application is accepted.
            result = My.Component.PreInit.IsValidApplication()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            'Vider le working
            commonTools.emptyTheFolder(Me.Paths.Workingfolder)

            result = My.Component.PreInit.IsDialogBoxClosed()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' Sauvagarde des clés
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' Takes the application process name and the typed Paths.
            result = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Me.Paths)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            result = My.Component.PreInit.isCorrectAccount()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' The Namespaces registry value is captured and deleted only after the standard user
            ' parameters are stored. TestComplete restores both in the same pairing.
            My.Component.PreInit.SaveParamUser(userParameters)
            ' Sauvegarde de la clé de registre du folder
            Me.saveRegistryKey()

            'Afficher l'explorateur
            commonTools.displayExplorer(Outl.OlDefaultFolders.olFolderInbox, Outl.OlWindowState.olMaximized)

            result = My.Component.PreInit.FinalTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return result
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any exception that is not already a WindowsApplicationException is wrapped, traced
            ' and rethrown with the PreInit error number. Rethrowing keeps the lifecycle from
            ' continuing on a half-prepared state.
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU7x6212_PreInit_Error)
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exp
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Clears the move-folder MRU entries so earlier user choices do not show. It then shows the
    ''' explorer's current folder and runs the component's final init tasks.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' Initialisation de l'objet JALRALOR.folder
        Dim jalralorFolder As Outl.MAPIFolder = Nothing
        Dim fileInfo As FileInfos
        Dim folderInfo As FolderInfos

        Try

            Dim result As ReadyState

            Try

                result = My.Component.Init.CommonTasks()
                If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                    Return result
                End If

                folderInfo = New FolderInfos()
                folderInfo.SourceFolder = Me.Paths.SourceFilePath
                folderInfo.DestinationFolder = Me.Paths.Workingfolder

                ' MRU : suppression des entrées des utilisateurs
                'Suppression de la clé modelun dans le registre
                commonTools.deleteMruValues(commonTools.getMruRegKey(), Tools.Common.eMruType.moveFolderMRU)
                ' Redisplays the folder that is already current in the active explorer.
                commonTools.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

                ' -- Final tasks -- 
                My.Component.Init.FinalTasks()
            Catch e As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Throw
            Catch ex As Exception
                Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
                exp.ErrorNumber = CInt(enuExceptionNumber.AU7x6212_Init_Error)
                Trace.TraceError("Error : " & exp.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Throw exp
            End Try
        Finally
            ' The Finally only releases the local references, on success and on failure alike.
            folderInfo = Nothing
            fileInfo = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares the exercise scene. It records which mails are open, closes the bookmarked ones,
    ''' and creates, saves and displays a generated mail. It then removes any template file left
    ''' from an earlier run.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Dim oMail As Outl.MailItem = Nothing
        Dim mailOpeneds As New List(Of Outl.MailItem)
        Dim idMailFromTemplate As String = String.Empty
        Dim templateDirectory As String = String.Empty
        Dim DirInfo As DirectoryInfo

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            Dim result As ReadyState
            result = My.Component.InitComplete.CommonTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return result
            End If

            mailOpeneds = Me.getMailsOpened()
            ' The IDs are captured before any mail is closed, so the bookmarked mails closed just
            ' below are also in the list.
            initMailIdList = mailOpeneds.ConvertAll(Of String)(AddressOf Me.mailtoId)

            'Close mail displayed
            For iCount As Integer = 0 To mailOpeneds.Count - 1
                ' The search is case-insensitive because the body is lower-cased first. Each match
                ' is closed with olDiscard, so no changes are saved.
                If mailOpeneds(iCount).HTMLBody.ToLower().ToLower().Contains("enibookmark") Then
                    mailOpeneds(iCount).Close(Outl.OlInspectorClose.olDiscard)
                End If
            Next iCount

            ' Creation et sauvegarde du mail pour le template
            oMail = DirectCast(My.Component.ApplicationManager.Application.CreateItem(Outl.OlItemType.olMailItem), Outl.MailItem)
            ' The HTML body comes from the "var_newmail_htmlbody" resource after getHtmlBody fills
            ' in the region code and the twelve text placeholders.
            oMail.HTMLBody = getHtmlBody(My.Component.Resources.AuResources.GetStringValue("var_newmail_htmlbody"))

            ' Save must come before EntryID and CreationTime are read. Those two values identify
            ' the mail later in Test and TestComplete.
            oMail.Save()
            entryId = oMail.EntryID
            initDate = oMail.CreationTime
            'Affichage du mail newmail puis enregistrement au format template
            oMail.Display()
            oMail.GetInspector.Activate()
            oMail.GetInspector.WindowState = Outl.OlWindowState.olMaximized

            ' Looks up the inspector window by its caption and the given window class, and stores
            ' the handle for the application manager.
            My.Component.ApplicationManager.ActiveInspectorHandle = dialogBox.findHwndWindow(oMail.GetInspector.Caption, "rctrl_renwnd32")

            'suppression du fichier Template s'il existe déjà
            DirInfo = New DirectoryInfo(Me.Paths.TemplateFolder())
            ' The template path sits in the parent of TemplateFolder, not inside it. Test and
            ' TestComplete build the same path.
            templateDirectory = Path.Combine(DirInfo.Parent.FullName, My.Component.Resources.AuResources.GetStringValue("var_templatefilename"))
            If File.Exists(templateDirectory) Then
                File.Delete(templateDirectory)
            End If

            DirInfo = New DirectoryInfo(Me.Paths.TemplateFolder())
            ' Also removes a .msg file of the same name. For example, a resource value of
            ' "name.oft" also removes "name.msg".
            templateDirectory = Path.Combine(DirInfo.Parent.FullName, My.Component.Resources.AuResources.GetStringValue("var_templatefilename").Replace(".oft", ".msg"))
            If File.Exists(templateDirectory) Then
                File.Delete(templateDirectory)
            End If

            ' -- Final tasks --

            result = My.Component.InitComplete.FinalTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return result
            End If
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU7x6212_InitComplete_Error)
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exp
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Before testing, checks that an explorer window exists and brings Outlook to the front
    ''' without further options.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim oFolder As Outl.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            Dim result As ReadyState

            result = My.Component.PreTest.CommonTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            result = My.Component.PreTest.hasExplorer()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            'Activation de l'application
            My.Component.ApplicationManager.Activate(False)

            result = My.Component.PreTest.FinalTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU7x6212_PreTest_Error)
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exp
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the exercise with four checks in order. The first one that fails sets Score 0 and its
    ''' own message (Html_Response_A to D) and still returns Ok, so a wrong answer is a graded
    ''' result, not an error. Only when all four pass is the Score set to 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim DirInfo As DirectoryInfo
        Dim templateFullName As String = String.Empty

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        result = New Result()
        Try

            'Initialisations
            DirInfo = New DirectoryInfo(Me.Paths.TemplateFolder())
            ' This is the same parent-folder path that InitComplete cleared, so any file found
            ' here was created after the exercise started.
            templateFullName = Path.Combine(DirInfo.Parent.FullName, My.Component.Resources.AuResources.GetStringValue("var_templatefilename"))

            'Verification de l'existence du fichier template
            If Not File.Exists(templateFullName) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Verification du contenu du template
            If Not isCorrectTemplate(templateFullName) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            'Verification de la fermeture du mail initial
            If Not isMailClosed() Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Verification du mail basé sur le template
            If Not isMailFromTemplate() Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Resultat final
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU7x6212_Test_Error)
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exp
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

        ' -- Final tasks --
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes the exercise. It restores settings and the Namespaces value, closes the mails the
    ''' exercise opened, deletes the template and removes the generated mail. It then restores the
    ''' registry values and runs the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Dim DirInfo As DirectoryInfo
        Dim itemFound As Outl.MailItem
        Dim mailOpeneds As New List(Of Outl.MailItem)
        Dim oItem As Outl.MailItem = Nothing
        Dim templateFullName As String = String.Empty

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            'Initialisations
            Dim result As ReadyState = My.Component.TestComplete.CommonTasks()

            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then

                ' When CommonTasks asks to wait for a manual action, the registry values are left
                ' as they are. Every other non-Ok state restores them before returning.
                If result.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return result
            End If

            '----------------------------------------------------Restoration des parametres utilisateurs----------------------------------------------------
            My.Component.TestComplete.RestoreParamUser(userParameters)
            ' Writes the Namespaces value back only if PreInit captured one.
            Me.restoreRegistryKey()

            'Fermeture des mails ouverts
            mailOpeneds = Me.getMailsOpened()
            For iCount As Integer = 0 To mailOpeneds.Count - 1
                ' Bookmarked mails are always discarded. Another mail stays open only if its
                ' EntryID was in initMailIdList, meaning it was open before the exercise. For
                ' example, a mail the user composed during the exercise has a new ID and is
                ' discarded.
                If mailOpeneds(iCount).HTMLBody.ToLower().ToLower().Contains("enibookmark") Then
                    mailOpeneds(iCount).Close(Outl.OlInspectorClose.olDiscard)
                Else
                    ' itemFound is the mail itself when its ID matches, otherwise Nothing.
                    itemFound = If(findMailbyId(mailOpeneds(iCount)), mailOpeneds(iCount), Nothing)
                    If itemFound Is Nothing Then
                        mailOpeneds(iCount).Close(Outl.OlInspectorClose.olDiscard)
                    End If
                End If
            Next iCount

            'suppression du fichier Template s'il existe déjà
            DirInfo = New DirectoryInfo(Me.Paths.TemplateFolder())
            templateFullName = Path.Combine(DirInfo.Parent.FullName, My.Component.Resources.AuResources.GetStringValue("var_templatefilename"))
            If File.Exists(templateFullName) Then
                File.Delete(templateFullName)
            End If

            ' Closes without saving any open mail tagged "JALRALOR".
            oItem = DirectCast(commonTools.getObjectTaggedFromInspector("JALRALOR", Outl.OlItemType.olMailItem), Outl.MailItem)
            If oItem IsNot Nothing Then
                oItem.Close(Outl.OlInspectorClose.olDiscard)
            End If

            ' Fetches the generated mail by the entryId saved in InitComplete, using the StoreID
            ' of the default Drafts folder. It is then removed along with the given tag.
            oItem = DirectCast(commonTools.getItemFromId(entryId, My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Outl.OlDefaultFolders.olFolderDrafts).StoreID), Outl.MailItem)
            jalralorManager.deleteCompleteItem(oItem, "JALRALORMail212")

            My.Component.TestComplete.RestoreRegistryValues(userParameters)
            '-- Final tasks --

            My.Component.TestComplete.FinalTasks(Me.Paths)
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU7x6212_TestComplete_Error)
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exp
        Finally
            oItem = Nothing
            mailOpeneds = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function


    ' Fonction permettant de savoir si le template est un mail contenant le bookmark
    Public Function isCorrectTemplate(ByVal sPathFile As String) As Boolean
        Dim oItem As Object = Nothing
        Dim oMail As Outl.MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "isCorrectTemplate")
        Try

            ' For example, if the generated mail was created at 10:00:00 and the file at 09:59:00,
            ' the file cannot be the user's template and fails at once.
            If File.GetCreationTime(sPathFile) < initDate Then
                Return False
            End If

            oItem = My.Component.ApplicationManager.Application.CreateItemFromTemplate(sPathFile)

            If Not (TypeOf oItem Is Outl.MailItem) Then
                ' A non-mail item cannot go in oMail, so it is closed by reflection instead.
                closeObject(oItem)
                Return False
            End If

            oMail = DirectCast(oItem, Outl.MailItem)
            If Not oMail.HTMLBody.ToLower.Contains("enibookmark") Then
                Return False
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "isCorrectTemplate")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du isCorrectTemplate de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU7x6212_isCorrectTemplate_Error)
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "isCorrectTemplate")
            Throw exp
        Finally
            oItem = Nothing
            If oMail IsNot Nothing Then
                ' The mail opened from the template is closed here on every path, including the
                ' True path.
                oMail.Close(Outl.OlInspectorClose.olDiscard)
            End If
            oMail = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "isCorrectTemplate")

        Return True
    End Function

    'verifie que le nouveau mail est crée à partir de ce template
    Public Function isMailFromTemplate() As Boolean
        Dim mailOpeneds As New List(Of Outl.MailItem)

        TraceHelp.DebutTrace(Me.GetType().ToString(), "isMailFromTemplate")

        Try
            mailOpeneds = Me.getMailsOpened()
            If mailOpeneds.Count = 0 Then
                Return False
            End If

            'Vérification de l'existence d'un enibookmark dans le corps du mail
            If Not mailOpeneds.Exists(AddressOf findBookmark) Then
                Return False
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "isMailFromTemplate")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du isMailFromTemplate de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU7x6212_isMailFromTemplate_Error)
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "isMailFromTemplate")
            Throw exp
        Finally
            mailOpeneds = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "isMailFromTemplate")

        Return True
    End Function

    ' Renvoie une liste de mails
    Public Function getMailsOpened() As List(Of Outl.MailItem)
        Dim oInspector As Outl.Inspector = Nothing
        Dim mailsOpen As New List(Of Outl.MailItem)
        Dim oMailItem As Outl.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "getMailsOpened")
        Try
            For Each oInspector In My.Component.ApplicationManager.Application.Inspectors
                If commonTools.isInspectorOpened(oInspector) Then
                    If TypeOf oInspector.CurrentItem Is Outl.MailItem Then
                        oMailItem = DirectCast(oInspector.CurrentItem, Outl.MailItem)
                        mailsOpen.Add(oMailItem)
                    End If
                End If
            Next

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "getMailsOpened")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du getMailsOpened de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU7x6212_getMailsOpened_Error)
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "getMailsOpened")
            Throw exp
        Finally
            oInspector = Nothing
            oMailItem = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "getMailsOpened")

        Return mailsOpen
    End Function

    ''' <summary>
    ''' Replaces "#coderegion#" with the two-letter name of the current Windows region, then
    ''' replaces "#var_text1#" to "#var_text12#" with the resources of the same name. Because each
    ''' placeholder ends in "#", replacing "#var_text1#" does not touch "#var_text10#".
    ''' </summary>
    Private Function getHtmlBody(ByVal htmlbody As String) As String
        TraceHelp.DebutTrace(Me.GetType().ToString(), "getHtmlBody")
        Try

            htmlbody = htmlbody.Replace("#coderegion#", RegionInfo.CurrentRegion.Name)
            For i As Integer = 1 To 12
                htmlbody = htmlbody.Replace("#var_text" & i & "#", My.Component.Resources.AuResources.GetStringValue("var_text" & i))
            Next

        Catch exp As WindowsApplicationException
            Trace.TraceError("Error : " & exp.ToString())
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du getHtmlBody de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU7x6212_getHtmlBody_Error)
            Trace.TraceError("Error : " & exp.ToString())
            Throw exp
        Finally
            TraceHelp.FinTrace(Me.GetType().ToString(), "getHtmlBody")
        End Try
        Return htmlbody
    End Function

    ''' <summary>
    ''' Returns True when no open mail has the creation time recorded for the generated mail,
    ''' matched through findInitMail.
    ''' </summary>
    Private Function isMailClosed() As Boolean
        Dim mailOpeneds As New List(Of Outl.MailItem)

        TraceHelp.DebutTrace(Me.GetType().ToString(), "isMailClosed")
        Try
            mailOpeneds = Me.getMailsOpened()

            If mailOpeneds.Exists(AddressOf findInitMail) Then
                Return False
            End If

        Catch exp As WindowsApplicationException
            Trace.TraceError("Error : " & exp.ToString())
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du isMailClosed de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU7x6212_isMailClosed_Error)
            Trace.TraceError("Error : " & exp.ToString())
            Throw exp
        Finally
            TraceHelp.FinTrace(Me.GetType().ToString(), "isMailClosed")
        End Try

        Return True
    End Function

    ' fonction de recherche du mail contenant le bookmark
    Public Function findBookmark(ByVal mail As Outl.MailItem) As Boolean
        If mail.HTMLBody.ToLower.Contains("enibookmark") Then
            Return True
        End If
        Return False
    End Function

    ' fonction de recherche du mail newmail
    Public Function findInitMail(ByVal mail As Outl.MailItem) As Boolean
        ' The mail is identified by exact equality of its CreationTime with initDate, not by
        ' EntryID.
        If mail.CreationTime = initDate Then
            Return True
        End If
        Return False
    End Function

    ' Methode permettant de sauvegarder la valeur unique de la clé de registre Namespaces et l'enlève de la registrekey
    Private Overloads Sub saveRegistryKey()
        Dim os As RegistryKey = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "saveRegistryKey")
        os = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Outlook\Office Explorer", True)
        If os IsNot Nothing Then
            If os.GetValue("Namespaces") IsNot Nothing Then
                'Sauvegarde de la clé namespaces si elle existe
                userParameters.namespaces = DirectCast(os.GetValue("Namespaces"), System.Array)
                ' Suppression de la clé namespaces
                os.DeleteValue("Namespaces")
                ' Fermeture de la registry key
                os.Close()
            Else
                ' MRU : suppression des entrées des utilisateurs
                'Suppression de la clé modelun dans le registre
                commonTools.deleteMruValues(commonTools.getMruRegKey(), Tools.Common.eMruType.moveFolderMRU)
                os.Close()
            End If
        End If
        TraceHelp.FinTrace(Me.GetType().ToString(), "saveRegistryKey")
    End Sub

    ' Methode permettant de restaurer la valeur unique de la clé de registre Namespaces 
    Private Overloads Sub restoreRegistryKey()
        Dim os As RegistryKey = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "restoreRegistryKey")

        If userParameters.namespaces IsNot Nothing Then
            os = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Outlook\Office Explorer", True)
            If os Is Nothing Then
                Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\15.0\Outlook\Office Explorer").Close()
                os = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Outlook\Office Explorer", True)
            End If
            os.SetValue("Namespaces", userParameters.namespaces, RegistryValueKind.Binary)
            os.Close()
        End If
        TraceHelp.FinTrace(Me.GetType().ToString(), "restoreRegistryKey")
    End Sub

    'Fermeture d'un objet
    Private Sub closeObject(ByVal item As Object)
        TraceHelp.DebutTrace("Common", "closeObject")
        Try
            item.GetType().InvokeMember("close", System.Reflection.BindingFlags.InvokeMethod, Nothing, item, New Object() {Outl.OlInspectorClose.olDiscard})
        Catch ex As Exception
            TraceHelp.FinTrace("Common", "closeObject")
        End Try
        TraceHelp.FinTrace("Common", "closeObject")
    End Sub

    ' Transformation du mail en id
    Private Function mailtoId(ByVal mailItem As Outl.MailItem) As String
        Return mailItem.EntryID
    End Function

    ' Fonction de recherche du mail en fonction de son id
    Private Function findMailbyId(ByVal mailItem As Outl.MailItem) As Boolean
        For iCount As Integer = 0 To initMailIdList.Count - 1
            If mailItem.EntryID = initMailIdList(iCount) Then
                Return True
            End If
        Next
        Return False
    End Function

#End Region

#Region "enums"

    ''' <summary>
    ''' Error numbers start at 42506657 for PreInit and go up by one per member. Init is 42506658,
    ''' and getHtmlBody, the eleventh member, is 42506667.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x6212_PreInit_Error = 42506657
        AU7x6212_Init_Error
        AU7x6212_InitComplete_Error
        AU7x6212_PreTest_Error
        AU7x6212_Test_Error
        AU7x6212_TestComplete_Error
        AU7x6212_isCorrectTemplate_Error
        AU7x6212_isMailFromTemplate_Error
        AU7x6212_getMailsOpened_Error
        AU7x6212_isMailClosed_Error
        AU7x6212_getHtmlBody_Error
    End Enum

#End Region

End Class
