Imports System.IO
Imports MsOutlook = Microsoft.Office.Interop.Outlook
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component

'-------------------------------------------------------------------------------
' Classe Assigned Unit
'-------------------------------------------------------------------------------
Friend Class AU7x8212
    Inherits AssignedUnitModel

#Region "Déclaration des variables"
    'Déclaration des objets requis pour l'AssignedUnit
    Private userParameters As New UserParameters
    Private jalralorManager As New JalralorFolderManager
    Private common As New Tools.Common
    Private initEntryId As String = String.Empty
    Private initDate As DateTime
    Private dialogBox As New DialogBox
    Private entryId As String = String.Empty
    Private initMailIdList As New List(Of String)
    Private Registry As New Tools.Registry

    ''' <summary>
    ''' One value per method of this class, set on the exception raised when that method wraps
    ''' an unexpected error.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x8212_PreInit_Error = 74541870
        AU7x8212_Init_Error = 74541871
        AU7x8212_InitComplete_Error = 74541872
        AU7x8212_PreTest_Error = 74541873
        AU7x8212_Test_Error = 74541874
        AU7x8212_TestComplete_Error = 74541875
        AU7x8212_isCorrectTemplate_Error = 74541876
        AU7x8212_isMailFromTemplate_Error = 74541877
        AU7x8212_getMailsOpened_Error = 74541878
        AU7x8212_isMailClosed_Error = 74541879
        AU7x8212_getHtmlBody_Error = 74541880
    End Enum

#End Region

#Region "Spécifique à chaque projet"
    '---------------------------------------------------------------------------
    ' Retourne le guid permettant à l'intercepteur d'identifier l'assigned unit
    '---------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property

    ' ---------------------------------------------------------------------------
    ' Retourne le chemin des fichiers de l'AU
    ' ---------------------------------------------------------------------------
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' DirectCast throws InvalidCastException when the base Paths is not of the Outlook
            ' component's Paths type.
            Return DirectCast(MyBase.Paths, Outlook.Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region "Implémentation des méthodes de base du composant AU"
    '---------------------------------------------------------------------------
    ' PreInit 
    '      - Fermer l'application
    '      - Vider le répertoire de travail
    '      - Fermer les fenêtres de confirmation
    '      - Modifier les valeurs de la base de registre
    '---------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        '---------------------------------------------------------------------------
        ' Trace utilisée pour le debug
        ' Ne supprimez pas ( ou commentez ) cette instruction de trace. En cas de 
        ' problème lors de la mise au point de votre AssignedUnit, elle seule vous 
        ' permettra d'expliquer le pourquoi du problème
        '---------------------------------------------------------------------------

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            '----------------------------------------------------
            ' PreInit commun à tous les AU
            '----------------------------------------------------

            'Lancer l'application
            Dim preinitResult As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)

            ' Each step returns its non-Ready state at once. Later steps, including the
            ' registry and user-parameter saves that TestComplete restores, then do not run.
            If (Not preinitResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return preinitResult

            ' Vérifier que l'application a été lancée
            preinitResult = My.Component.PreInit.IsValidApplication()
            If (Not preinitResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return preinitResult

            ' Suppression du template ainsi que du fichier issu du mail
            common.emptyTheFolder(Paths.Workingfolder)

            ' Fermer les messages d'attente
            preinitResult = My.Component.PreInit.IsDialogBoxClosed()
            If (Not preinitResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return preinitResult

            ' Sauvegarde des valeurs clés de registre
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' ------------------------------------------------------------------------------------------------------------------------------------
            ' Renseigne le nom du processus à terminer en fin de preinit
            ' Ne renseigner qu'un nom de processus à terminer par AU
            ' Vérifier que l'AU tue bien le processus qu'elle a créer dans son finally Pretest ( ou test, selon ce qui est le + judicieux dans
            ' l'AU )
            ' ------------------------------------------------------------------------------------------------------------------------------------
            preinitResult = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If (Not preinitResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return preinitResult

            ' Vérifier que le compte sur lequel se connecte l'apprenant est bien le compte par défaut (vert)
            preinitResult = My.Component.PreInit.isCorrectAccount()
            If (Not preinitResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return preinitResult

            'Sauvegarder les paramètres Utilisateur
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Pairs with restoreNameSpaceKey in TestComplete.
            Registry.saveNameSpaceKey(userParameters)

            'Afficher l'explorateur sur la boîte de réception
            common.displayExplorer(MsOutlook.OlDefaultFolders.olFolderInbox, MsOutlook.OlWindowState.olMaximized)

            ' PreInit commun à tous les AU
            preinitResult = My.Component.PreInit.FinalTasks()
            If (Not preinitResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return preinitResult
            End If


        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so its own error number
            ' survives. Any other exception is wrapped below with this method's number. Every
            ' method of this class follows the same pattern.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x8212_PreInit_Error
            Trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw ex2

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base PreInit runs only after every step returned Ready.
        Return MyBase.PreInit()

    End Function

    '---------------------------------------------------------------------------
    ' Init 
    '      - Afficher l'explorateur
    '---------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState
        '---------------------------------------------------------------------------
        ' Trace utilisée pour le debug
        ' Ne supprimez pas ( ou commentez ) cette instruction de trace. En cas de 
        ' problème lors de la mise au point de votre AssignedUnit, elle seule vous 
        ' permettra d'expliquer le pourquoi du problème
        '---------------------------------------------------------------------------
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            ' On effectue le preinit des tâches communes à tous les AU
            Dim preinitResult As AssignedUnit.ReadyState = My.Component.Init.CommonTasks()

            If (Not preinitResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                'Si le preinit échoue alors on ferme le composant
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return preinitResult
            End If

            Dim info As New FolderInfos()
            info.SourceFolder = Paths.SourceFilePath
            info.DestinationFolder = Paths.Workingfolder

            ' Needs an active explorer. Without one the call fails and Init raises its own
            ' error number.
            common.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)

            'Effectuer le preinit des tâches spécifiques 
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x8212_Init_Error
            Trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw ex2

        Finally

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function


    '---------------------------------------------------------------------------
    ' InitComplete 
    '      - Ecrire le message utilisateur
    '      - Créer un mail 
    '---------------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim newMailItem As MsOutlook.MailItem = Nothing
        Dim mailItemList As New List(Of MsOutlook.MailItem)
        Dim sPath As String = String.Empty
        Dim sPathmsg As String = String.Empty
        '---------------------------------------------------------------------------
        ' Trace utilisée pour le debug
        ' Ne supprimez pas ( ou commentez ) cette instruction de trace. En cas de 
        ' problème lors de la mise au point de votre AssignedUnit, elle seule vous 
        ' permettra d'expliquer le pourquoi du problème
        '---------------------------------------------------------------------------
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' On effectue le preinitComplete des tâches communes à tous les AU
            Dim preinitResult As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()

            If (Not preinitResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                'Si le preinitComplete échoue alors on ferme le composant
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return preinitResult
            End If

            mailItemList = getMailsOpened()

            'Récupère la liste des mails ouverts avant ouverture du mail par l'apprenant
            initMailIdList = mailItemList.ConvertAll(Of String)(AddressOf Me.mailtoId)


            For i As Integer = 0 To mailItemList.Count - 1
                ' An open mail that already carries the marker is discarded now, so it cannot
                ' make isMailFromTemplate pass at test time. Unsaved changes in those mails
                ' are lost.
                If (mailItemList(i).HTMLBody.ToLower().ToLower().Contains("enibookmark")) Then

                    mailItemList(i).Close(MsOutlook.OlInspectorClose.olDiscard)

                End If
            Next

            'Créer l'email à envoyer à l'apprenant
            newMailItem = DirectCast(My.Component.ApplicationManager.Application.CreateItem(MsOutlook.OlItemType.olMailItem), MsOutlook.MailItem)

            ' Remplissage du corps au format HTML
            newMailItem.HTMLBody = Me.getHtmlBody(My.Component.Resources.AuResources.GetStringValue("var_newmail_htmlbody"))
            ' Enregistre le mail créer afin de créer un template
            newMailItem.Save()

            'Récupère l'ID du mail créer
            Me.entryId = newMailItem.EntryID

            ' This is the key findInitMail uses to tell the prepared mail apart from every
            ' other open mail. It must come from the same item that is displayed below.
            initDate = newMailItem.CreationTime

            ' Missing.Value leaves Modal at its default, so the inspector opens non-modal and
            ' the code goes on at once.
            newMailItem.Display(System.Reflection.Missing.Value)

            newMailItem.GetInspector.Activate()

            newMailItem.GetInspector.WindowState = MsOutlook.OlWindowState.olMaximized


            'Récupère la fenêtre active
            My.Component.ApplicationManager.ActiveInspectorHandle = Me.dialogBox.findHwndWindow(newMailItem.GetInspector.Caption, "rctrl_renwnd32")


            'Supprimer template créer par l'AU
            Dim di As DirectoryInfo = New DirectoryInfo(Paths.TemplateFolder)
            ' Any template left in the parent of TemplateFolder is removed before the learner
            ' works, so the File.Exists check in Test only passes for a file saved during this
            ' run. Test and TestComplete build this same path, so the learner must save under
            ' exactly this name in that folder.
            sPath = Path.Combine(di.Parent.FullName, My.Component.Resources.AuResources.GetStringValue("var_templatefilename"))
            If (File.Exists(sPath)) Then
                System.IO.File.Delete(sPath)
            End If


            'Supprimer template créer par l'AU
            Dim di2 As DirectoryInfo = New DirectoryInfo(Paths.TemplateFolder)
            ' The same cleanup applies to a file saved as a message, for example "sample.oft"
            ' gives "sample.msg". If the resource name has no ".oft", this path equals the one
            ' above and nothing more is removed.
            sPathmsg = Path.Combine(di2.Parent.FullName, My.Component.Resources.AuResources.GetStringValue("var_templatefilename").Replace(".oft", ".msg"))
            If (File.Exists(sPathmsg)) Then
                System.IO.File.Delete(sPathmsg)
            End If


            ' On effectue le preinitComplete des tâches communes à tous les AU
            preinitResult = My.Component.InitComplete.FinalTasks(True)


            If (Not preinitResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return preinitResult
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x8212_InitComplete_Error
            Trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw ex2
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    '---------------------------------------------------------------------------
    ' preTest
    '   - Le pré test est lancé seulement si la condition imposée par l'UO
    '---------------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        '---------------------------------------------------------------------------
        ' Trace utilisée pour le debug
        ' Ne supprimez pas ( ou commentez ) cette instruction de trace. En cas de 
        ' problème lors de la mise au point de votre AssignedUnit, elle seule vous 
        ' permettra d'expliquer le pourquoi du problème
        '---------------------------------------------------------------------------
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try

            ' On effectue le preinit des tâches communes à tous les AU
            Dim preinitResult As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If (Not preinitResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return preinitResult

            preinitResult = My.Component.PreTest.hasExplorer()
            If (Not preinitResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then Return preinitResult

            'Activer la fenêtre de l'application.
            My.Component.ApplicationManager.Activate(False)

            ' On effectue le preinitComplete des tâches communes à tous les AU
            preinitResult = My.Component.PreTest.FinalTasks()


            If (Not preinitResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return preinitResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x8212_PreTest_Error
            Trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw ex2

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function


    '---------------------------------------------------------------------------
    ' test => La note retournée correspond à : 
    '          - 100 si tout va bien
    '           -  0 si test non passé
    '---------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim action As String = String.Empty
        '---------------------------------------------------------------------------
        ' Trace utilisée pour le debug
        ' Ne supprimez pas ( ou commentez ) cette instruction de trace. En cas de 
        ' problème lors de la mise au point de votre AssignedUnit, elle seule vous 
        ' permettra d'expliquer le pourquoi du problème
        '---------------------------------------------------------------------------
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        'Initialisation de la notation.
        result = New Interfaces.AssignedUnit.Result()
        Try


            'Chemin du template créé par l'apprenant
            Dim di As DirectoryInfo = New DirectoryInfo(Paths.TemplateFolder)
            action = Path.Combine(di.Parent.FullName, My.Component.Resources.AuResources.GetStringValue("var_templatefilename"))

            ' The checks run in a fixed order, and the first failure decides both the score of
            ' 0 and the message. The order is: no file, then a wrong template, then the
            ' prepared mail still open, then no mail opened from the template. Every failure
            ' still returns Ready, with the result filled in.
            If (Not File.Exists(action)) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            'Effectue la vérification du template.
            If (Me.isCorrectTemplate(action) = False) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Effectue la vérification à la fermeture du premier mail.
            If (Me.isMailClosed() = False) Then
                ' isMailClosed is False while any open mail has initDate as its creation time.
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Effectue la vérification pour savoir si le mail appartient au template.
            If (Me.isMailFromTemplate() = False) Then
                ' This check runs only after isMailClosed passed, so no open mail has the
                ' prepared mail's creation time at this point. Any open mail still carrying
                ' the marker is therefore counted as one opened from the template.
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This is reached only when all four checks passed. The score is never between 0
            ' and 100.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x8212_Test_Error
            Trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw ex2
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    '---------------------------------------------------------------------------
    ' TestComplete 
    '   - TestComplete se fait seulement si le test est passé avec succès 
    '---------------------------------------------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim mailItemList As New List(Of MsOutlook.MailItem)
        Dim action As String = String.Empty
        Dim newMailItem As MsOutlook.MailItem = Nothing

        '---------------------------------------------------------------------------
        ' Trace utilisée pour le debug
        ' Ne supprimez pas ( ou commentez ) cette instruction de trace. En cas de 
        ' problème lors de la mise au point de votre AssignedUnit, elle seule vous 
        ' permettra d'expliquer le pourquoi du problème
        '---------------------------------------------------------------------------
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim preTestResult As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()

            If (Not preTestResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' When CommonTasks is not Ready, the rest of the cleanup is skipped. Registry
                ' values are still restored unless the step was Skipped.
                If (preTestResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction) Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If

                Return preTestResult
            End If


            'Restaure les paramètres Utilisateur
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Pairs with saveNameSpaceKey in PreInit, just as RestoreParamUser pairs with
            ' SaveParamUser.
            Registry.restoreNameSpaceKey(userParameters)

            mailItemList = Me.getMailsOpened()

            ' Marker mails are always closed. Other mails are closed only when their EntryID
            ' was not recorded in InitComplete, so mails the learner had open before the step
            ' stay open. Changes in the closed mails are discarded.
            For j As Integer = 0 To mailItemList.Count - 1
                If (mailItemList(j).HTMLBody.ToLower().ToLower().Contains("enibookmark")) Then

                    mailItemList(j).Close(MsOutlook.OlInspectorClose.olDiscard)
                ElseIf (Not Me.findMailbyId(mailItemList(j))) Then
                    mailItemList(j).Close(MsOutlook.OlInspectorClose.olDiscard)
                End If
            Next

            'Supprimer template créer par l'AU
            Dim di As DirectoryInfo = New DirectoryInfo(Paths.TemplateFolder)
            action = Path.Combine(di.Parent.FullName, My.Component.Resources.AuResources.GetStringValue("var_templatefilename"))

            If (File.Exists(action)) Then
                File.Delete(action)

            End If

            'Récupère le premier mail de l'AU
            newMailItem = DirectCast(common.getObjectTaggedFromInspector("JALRALOR", MsOutlook.OlItemType.olMailItem), MsOutlook.MailItem)

            ' When no tagged mail is found, nothing is closed.
            If (newMailItem IsNot Nothing) Then

                'Ferme le le mail de l'AU.
                newMailItem.Close(MsOutlook.OlInspectorClose.olDiscard)

            End If

            'Récupère le mail crée par l'AU.
            newMailItem = DirectCast(Me.common.getItemFromId(entryId, My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(MsOutlook.OlDefaultFolders.olFolderDrafts).StoreID), MsOutlook.MailItem)

            'Supprimer le mail créer par l'AU
            jalralorManager.deleteCompleteItem(newMailItem, "JALRALORMail212")

            ' Restaure les anciennes valeurs de la base de registre
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            Dim testCompleteResult As AssignedUnit.ReadyState = My.Component.TestComplete.FinalTasks(Paths)
            If (Not testCompleteResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return testCompleteResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x8212_TestComplete_Error
            Trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw ex2
        Finally
            newMailItem = Nothing
            mailItemList = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region


#Region "Fonction particulière de l'AssignedUnit"

    ''' <summary>
    ''' Vérifie si le template utilisé est correct.
    ''' </summary>
    ''' <param name="sPathFile">Chemin du chemin d'accès du fichier template.</param>
    ''' <returns>True si le template est correct.</returns>
    ''' <remarks></remarks>
    Public Function isCorrectTemplate(ByVal sPathFile As String) As Boolean
        Dim mailItem As [Object] = Nothing
        Dim newMailItem As MsOutlook.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "isCorrectTemplate")

        Try

            ' CreateItemFromTemplate builds a new item from the file without displaying it.
            ' That item is not a mail when the learner saved another item type.
            mailItem = My.Component.ApplicationManager.Application.CreateItemFromTemplate(sPathFile)

            'Vérifie si l'objet est de type mail.
            If (Not TypeOf mailItem Is MsOutlook.MailItem) Then

                ' closeObject uses late binding because the item's type is unknown here. It
                ' swallows any error from the close, so a non-mail template ends as False
                ' rather than an exception from this call.
                Me.closeObject(mailItem)
                Return False

            End If

            newMailItem = DirectCast(mailItem, MsOutlook.MailItem)

            'Vérifie que le template contient bien le bookmark initialisé par l'UO
            If (newMailItem.HTMLBody.ToLower().Contains("enibookmark") = False) Then
                ' The Finally block still discards the mail built from the template when this
                ' returns False.
                Return False
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "isCorrectTemplate")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du isCorrectTemplate de la classe : " & Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x8212_isCorrectTemplate_Error
            Trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "isCorrectTemplate")
            Throw ex2
        Finally

            mailItem = Nothing

            'Ferme le mail créer à partir du template obline.
            If (newMailItem IsNot Nothing) Then

                ' The throwaway item is closed without saving, in every outcome after the cast
                ' succeeded.
                newMailItem.Close(MsOutlook.OlInspectorClose.olDiscard)

            End If

            newMailItem = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "isCorrectTemplate")
        Return True

    End Function

    ''' <summary>
    ''' Vérifie si le mail appartient au template.
    ''' </summary>
    ''' <returns>True si le mail est contient le template.</returns>
    ''' <remarks></remarks>
    Public Function isMailFromTemplate() As Boolean
        Dim mailItemList As New List(Of MsOutlook.MailItem)

        TraceHelp.DebutTrace(Me.GetType().ToString(), "isMailFromTemplate")
        Try

            'Récupère tous les mails ouverts.
            mailItemList = getMailsOpened()

            ' An empty list returns False at once; Exists would also give False for it.
            If (mailItemList.Count = 0) Then
                Return False
            End If

            'Vérifie si un mail issu du template est ouvert.
            If (mailItemList.Exists(AddressOf Me.findBookmark) = False) Then
                Return False
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "isMailFromTemplate")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du isMailFromTemplate de la classe : " & Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x8212_isMailFromTemplate_Error
            Trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "isMailFromTemplate")
            Throw ex2
        Finally
            mailItemList = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "isMailFromTemplate")

        Return True


    End Function

    ''' <summary>
    ''' Récupère tous les inspectors de type mail.
    ''' </summary>
    ''' <returns>Liste des inspetors de types mail.</returns>
    ''' <remarks></remarks>
    Public Function getMailsOpened() As List(Of MsOutlook.MailItem)
        Dim mailItemList As New List(Of MsOutlook.MailItem)
        Dim inspector As MsOutlook.Inspector = Nothing
        Dim mailItem As MsOutlook.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "getMailsOpened")
        Try

            ' Only inspectors that isInspectorOpened accepts and whose current item is a mail
            ' are listed; other item types are skipped. The result is an empty list when none
            ' match, never Nothing.
            For Each inspector In My.Component.ApplicationManager.Application.Inspectors

                If (common.isInspectorOpened(inspector) = True) Then

                    If (TypeOf inspector.CurrentItem Is MsOutlook.MailItem) Then

                        mailItem = DirectCast(inspector.CurrentItem, MsOutlook.MailItem)
                        mailItemList.Add(mailItem)
                    End If

                End If

            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "getMailsOpened")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du getMailsOpened de la classe : " & Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x8212_getMailsOpened_Error
            Trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "getMailsOpened")
            Throw ex2
        Finally

            inspector = Nothing
            mailItem = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "getMailsOpened")

        Return mailItemList

    End Function

    ''' <summary>
    ''' Modifie le corps du mail en html.
    ''' </summary>
    ''' <param name="htmlbody">L'html.</param>
    ''' <returns>html modifié.</returns>
    ''' <remarks></remarks>
    Private Function getHtmlBody(ByVal htmlbody As String) As String
        TraceHelp.DebutTrace(Me.GetType().ToString(), "getHtmlBody")
        Try

            ' RegionInfo.CurrentRegion.Name is the current region's code, for example "FR"
            ' when Windows is set to France. Replace is case-sensitive, so placeholders must
            ' match exactly.
            htmlbody = htmlbody.Replace("#coderegion#", System.Globalization.RegionInfo.CurrentRegion.Name)
            ' Only #var_text1# to #var_text12# are replaced: "#var_text3#" becomes resource
            ' var_text3, while a #var_text13# would stay in the body as it is.
            For i As Integer = 1 To 12
                htmlbody = htmlbody.Replace("#var_text" & i & "#", My.Component.Resources.AuResources.GetStringValue("var_text" & i))
            Next

        Catch ex As WindowsApplicationException
            Trace.TraceError("Error : " & ex.ToString())
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du getHtmlBody de la classe : " & Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x8212_getHtmlBody_Error
            Trace.TraceError("Error : " & ex2.ToString())
            Throw ex2
        Finally
            TraceHelp.FinTrace(Me.GetType().ToString(), "getHtmlBody")

        End Try

        Return htmlbody

    End Function

    ''' <summary>
    ''' Vérifie si le mail créer par l'AU est toujours ouvert.
    ''' </summary>
    ''' <returns>True si le mail est fermé.</returns>
    ''' <remarks></remarks>
    Private Function isMailClosed() As Boolean
        Dim mailItemList As New List(Of MsOutlook.MailItem)

        TraceHelp.DebutTrace(Me.GetType().ToString(), "isMailClosed")
        Try

            'Récupère tous les mails ouverts.
            mailItemList = getMailsOpened()

            'Vérifie si le mail envoyé à l'apprenant est toujours ouvert.
            If (mailItemList.Exists(AddressOf Me.findInitMail) = True) Then
                ' Any open mail with initDate as its creation time counts as the prepared mail
                ' still being open.
                Return False
            End If


        Catch ex As WindowsApplicationException
            Trace.TraceError("Error : " & ex.ToString())
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du isMailClosed de la classe : " & Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU7x8212_isMailClosed_Error
            Trace.TraceError("Error : " & ex2.ToString())
            Throw ex2
        Finally
            TraceHelp.FinTrace(Me.GetType().ToString(), "isMailClosed")

        End Try

        ' Also reached when no mail is open at all.
        Return True

    End Function


    Public Function findBookmark(ByVal mail As MsOutlook.MailItem) As Boolean
        ' Lower-casing the body makes the match case-insensitive. Any mail whose body contains
        ' the marker counts, whatever else it holds.
        If (mail.HTMLBody.ToLower().Contains("enibookmark") = True) Then
            Return True

        Else
            Return False

        End If

    End Function

    Public Function findInitMail(ByVal mail As MsOutlook.MailItem) As Boolean
        ' The prepared mail is recognised only by its creation time, compared with initDate
        ' taken after it was saved in InitComplete. A mail opened from the learner's template
        ' gets its own creation time, so it does not match here even when its body is the
        ' same.
        If (mail.CreationTime = Me.initDate) Then
            Return True

        Else
            Return False

        End If

    End Function

    ''' <summary>
    ''' Ferme l'objet passé en paramètre
    ''' </summary>
    ''' <param name="item">Objet à fermer.</param>
    ''' <remarks></remarks>
    Private Sub closeObject(ByVal item As Object)

        TraceHelp.DebutTrace("Common", "closeObject")
        Try
            ' This calls a method named close with olDiscard by late binding. Errors are
            ' swallowed and only end the trace.
            item.GetType().InvokeMember("close", System.Reflection.BindingFlags.InvokeMethod, Nothing, item, New Object() {MsOutlook.OlInspectorClose.olDiscard})

        Catch ex As Exception
            TraceHelp.FinTrace("Common", "closeObject")
        End Try
        TraceHelp.FinTrace("Common", "closeObject")
    End Sub

    ''' <summary>
    ''' Converter used by ConvertAll in InitComplete.
    ''' </summary>
    Private Function mailtoId(ByVal mailItem As MsOutlook.MailItem) As String
        Return mailItem.EntryID
    End Function

    ''' <summary>
    ''' True when the mail's EntryID was among the mails open before InitComplete; TestComplete
    ''' keeps those mails open.
    ''' </summary>
    Private Function findMailbyId(ByVal mailItem As MsOutlook.MailItem) As Boolean

        For i As Integer = 0 To initMailIdList.Count - 1
            If (mailItem.EntryID = initMailIdList(i)) Then
                Return True
            End If
        Next

        Return False

    End Function
#End Region
End Class
