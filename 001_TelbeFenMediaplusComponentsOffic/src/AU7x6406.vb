#Region "Imports"

Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports System.Reflection
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.My.Component.Resources
Imports traceHelp = TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp
Imports tools = TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports System.Windows.Forms

#End Region

''' <summary>
''' Classe métier de l'AssignedUnit 7x6406 : Office 2013 - Outlook - Manipulation de la messagerie - Ajouter une PJ
''' </summary>
Friend Class AU7x6406 : Inherits AssignedUnitModel

#Region "Declarations"

    ''' <summary>
    ''' Energumene qui va contenir toutes vos valeurs de ressources (Valeurs en dur dans le code). Cet énergumène est accessible via la commande resources. Par exemple Resources.HtmlWelcomeMessage
    ''' </summary>
    Public Class ResourceManager : Inherits V1.AssignedUnit.ResourceManager

        ''' <summary>
        ''' Constructeur 
        ''' </summary>
        ''' <param name="typeName"></param>
        ''' <param name="resourceAssembly"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

        ''' <summary>
        ''' Test si le profil de l'utilisateur possède un compte
        ''' </summary>
        ''' <remarks></remarks> 
        Public Overrides ReadOnly Property HtmlQuery() As String
            Get
                ' DefaultStoreType starts as Exchange until PreInit or PreTest stores the detected
                ' account type. Until then, the account-based query text is returned.
                If DefaultStoreType = tools.Common.enuAccountType.None Then
                    Return GetStringValue("Html_Query_NotAccount")
                Else
                    Return GetStringValue("Html_Query")
                End If
            End Get
        End Property

        ''' <summary>
        ''' Recherche du type de stockage Exchange ou POP3
        ''' </summary>
        ''' <remarks></remarks>
        Private stateAccount As tools.Common.enuAccountType = tools.Common.enuAccountType.Exchange
        Public Property DefaultStoreType As tools.Common.enuAccountType
            Get
                Return stateAccount
            End Get
            Set(ByVal Value As tools.Common.enuAccountType)
                stateAccount = value
            End Set
        End Property
    End Class

#End Region

#Region "definition des enums"

    Friend Enum enuExceptionNumber As Integer
        AU7x6406_PreInit_Error = 42506714
        AU7x6406_Init_Error = 42506715
        AU7x6406_InitComplete_Error = 42506716
        AU7x6406_PreTest_Error = 42506717
        AU7x6406_Test_Error = 42506718
        AU7x6406_TestComplete_Error = 42506719
        AU7x6406_getListOfNewMails_Error = 43506619
    End Enum

#End Region

#Region "Declaration des variables"

    ''' <summary>
    ''' userParameters is filled in PreInit and read back in TestComplete. The same instance must
    ''' live across the phases.
    ''' </summary>
    Private userParameters As New tools.UserParameters
    Private jalralorManager As New tools.JalralorFolderManager
    Private common As New tools.Common
    Private dialogBox As New tools.DialogBox

    ''' <summary>
    ''' Date d'initialisation 
    ''' </summary>
    ''' <remarks></remarks>
    Private dateInit As DateTime

    ''' <summary>
    ''' Contient la liste des mails crées avec un pièce jointe
    ''' </summary>
    ''' <remarks></remarks>
    Private listMail As New List(Of Microsoft.Office.Interop.Outlook.MailItem)

    ''' <summary>
    ''' This is shared state for the attachmentFileName predicate and is rewritten before each
    ''' search in Test.
    ''' </summary>
    Private fileAttachmentName As String = String.Empty
    ''' <summary>
    ''' This is shared state for the equalItem predicate and is rewritten on each pass of the loop
    ''' in TestComplete.
    ''' </summary>
    Private currentMail As Microsoft.Office.Interop.Outlook.MailItem = Nothing

#End Region

#Region "Fonctions de la classe"

    ''' <summary>
    ''' Fonction qui permet d'obtenir la liste des mails contenant une pièce jointe créées depuis l'initialisation
    ''' </summary>
    ''' <returns>List(Outlook.MailItem)</returns>
    ''' <remarks></remarks>
    Private Function getListOfNewMails() As List(Of Microsoft.Office.Interop.Outlook.MailItem)
        Dim result As New List(Of Microsoft.Office.Interop.Outlook.MailItem)
        Dim insp As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        Dim mail As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        traceHelp.DebutTrace(Me.GetType.ToString, "getListOfNewMails")
        Try
            For Each insp In ApplicationManager.Application.Inspectors
                If TypeOf insp.CurrentItem Is Microsoft.Office.Interop.Outlook.MailItem Then
                    mail = CType(insp.CurrentItem, Microsoft.Office.Interop.Outlook.MailItem)
                    ' Only mails open in an inspector and created strictly after dateInit are
                    ' returned. Mails that are saved or sent and no longer open are not seen. If
                    ' InitComplete has not run, dateInit still holds the DateTime default, so
                    ' every open mail counts.
                    If mail.CreationTime > Me.dateInit Then
                        result.Add(CType(insp.CurrentItem, Microsoft.Office.Interop.Outlook.MailItem))
                    End If
                End If
            Next
        Catch wapEx As WindowsApplicationException
            traceHelp.FinTrace(Me.GetType.ToString, "getListOfNewMails")
            Throw
        Catch ex As Exception
            ' As in every phase method, a WindowsApplicationException is rethrown as is. Any other
            ' exception is wrapped with this method's error number, so the caller gets one
            ' exception type.
            Dim myEx As New WindowsApplicationException( _
                      "Une erreur est survenue durant la phase du getListOfNewContact de la classe : " & _
                      Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x6406_getListOfNewMails_Error
            Trace.TraceError("Error : " & myEx.ToString)
            traceHelp.FinTrace(Me.GetType.ToString, "getListOfNewMails")
            Throw myEx
        End Try
        traceHelp.FinTrace(Me.GetType.ToString, "getListOfNewMails")
        Return result
    End Function

    ''' <summary>
    ''' Permet de savoir si un inspector avec un nouveau mail est ouvert
    ''' </summary>
    ''' <param name="item"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function inspectorOpenened(ByVal item As Microsoft.Office.Interop.Outlook.MailItem) As Boolean
        If common.isInspectorOpened(item.GetInspector) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Vérifie si le nom du fichier existe
    ''' </summary>
    ''' <param name="item"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function attachmentFileName(ByVal item As Microsoft.Office.Interop.Outlook.MailItem) As Boolean
        Dim i As Integer
        For i = 1 To item.Attachments.Count
            ' Both sides are lowercased, so the lowercasing of the first name at 480 does not
            ' affect matching. The match is exact apart from case. The first attachment with that
            ' name makes the mail count.
            If item.Attachments(i).FileName.ToLower = fileAttachmentName.ToLower Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Fonction de comparaison
    ''' </summary>
    ''' <param name="item"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function equalItem(ByVal item As Microsoft.Office.Interop.Outlook.MailItem) As Boolean
        ' currentMail must be set before listMail.Exists calls this predicate. Mails are matched
        ' on CreationTime alone, so two different mails with the same creation time count as
        ' equal.
        If item.CreationTime = currentMail.CreationTime Then Return True
        Return False
    End Function

#End Region

#Region "Mecanismes de l'AU"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Outils pour le côté serveur. Cette fonction est appelée par le serveur pour récupérer facilement et rapidement les dossiers/fichier 
    ''' à transferer sur le poste client.
    ''' </summary>
    ''' <value>Structure</value>
    ''' <returns>Cet objet contient deux liste CAB files et Files</returns>
    ''' <remarks>
    ''' </remarks>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(MyBase.Paths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

    ''' <summary>
    ''' Cette fonction est lancée avant le lancement de l'application. Dans cette phase, on procède aux vérifications des pré-requis de votre AU et
    ''' éventuellement à la mise en place de l'environnement pour que le candidat puisse commencer l'exercice. C'est aussi à cet instant que vous
    ''' pouvez récupérer les informations du profil utilisateur afin de les restaurer en fin d'exercice.
    ''' Cette fonction peut être appellée en cours d'exercice si le serveur le demande. Dans ce cas, cela signifie que votre AU n'est pas correctement
    ''' configurée.
    ''' </summary>
    ''' <returns>ReadyState.Ko : Cet état provoque l'arrêt en douceur de l'AU. L'AU suivante est alors démarrée prématurement.</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        traceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim result As Base.AssignedUnit.ReadyState
        Try
            'AJOUT DES LIGNES QUI SUIVENT
            result = My.Component.PreInit.initAU(Me.Resources)
            ' Each check stops PreInit at the first non-Ok state and returns that state unchanged.
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

            result = My.Component.PreInit.IsValidApplication()
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

            result = My.Component.PreInit.IsDialogBoxClosed()
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

            ' Registry values are saved before the common tasks change the environment.
            ' TestComplete restores them from the same userParameters instance.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            result = My.Component.PreInit.CommonTasks(AuResources.ApplicationProcessName, Me.Paths)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

            'Type de stockage
            CType(Me.pioResources, ResourceManager).DefaultStoreType = common.getCurrentAccountType()

            'Vérification de l'account
            result = My.Component.PreInit.isCorrectAccount()
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

            ' The user parameters are saved only once the account check has passed.
            My.Component.PreInit.SaveParamUser(userParameters)

            common.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            result = My.Component.PreInit.FinalTasks()
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                traceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If
        Catch wapEx As WindowsApplicationException
            traceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException( _
                      "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                      Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x6406_PreInit_Error
            Trace.TraceError("Error : " & myEx.ToString)
            traceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myEx
        End Try
        traceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' When every step is Ok, the base class decides the returned state.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Cette fonction est lancée après le démarrage de l'application. Dans cette phase, on installe les fonctions qui seront utilisées et disponibles
    ''' pendant toute la durée de l'exercice. Par exemple, sur Excel, c'est à ce moment que l'on démarre l'enregistrement des macros pour pouvoir comparer pendant
    ''' l'exécution du test.
    ''' Cette fonction peut être appellée si le serveur le demande. Dans ce cas, cela signifie que le poste client est déséquilibré et à besoin 
    ''' d'une phase de pause. Dans ce cas, cette fonction est appellée après la fonction de test, à la place de la pré-initialisation.
    ''' </summary>
    ''' <returns>ReadyState.Ko : Cet état provoque l'arrêt en douceur de l'AU. L'AU suivante est alors démarrée prématurement.</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim ef As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        traceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fi As Base.Component.FolderInfos
        Try
            'AJOUT DES LIGNES QUI SUIVENT
            Dim result As Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks()
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                traceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return result
            End If

            fi = New Base.Component.FolderInfos()
            fi.SourceFolder = Me.Paths.SourceFilePath
            fi.DestinationFolder = Me.Paths.Workingfolder

            'Création du dossier de l'exercice
            ef = jalralorManager.createJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts)

            'Création des items dans le dossier de l'exercice
            jalralorManager.createJalralorItems(ef, Me.Paths)

            'Affichage du dossier de l'exercice
            common.displayFolder(ef)

            My.Component.Init.FinalTasks()
        Catch wapEx As WindowsApplicationException
            traceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException( _
                     "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                     Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x6406_Init_Error
            Trace.TraceError("Error : " & myEx.ToString)
            traceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myEx
        Finally
            fi = Nothing
        End Try
        traceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Cette fonction est lancée avant le lancement du test. Dans cette phase, on finalise l'interface de l'application. Par exemple, sur Excel, 
    ''' c'est à ce moment que l'on affiche les barres de formules, barres d'état, barre des menus... (à condition qu'elle soit définie dans l'AU) et 
    ''' que l'on arrête l'enregistrement des macros. Il y a 3 scrore possible ici:
    ''' - Les outils appropriés ne sont pas affichés: 0%.
    ''' - Les outils sont affichés mais mal positionnés (Par rapport à la configuration souhaitée): 50%
    ''' - Les outils sont affichés et bien positionnés: le score est calculé dans la fonction de test, puisque le score sera compris entre 50 et 100%
    ''' 
    ''' Cette fonction peut être appellée si le serveur le demande. Dans ce cas, cela signifie que l'AU précédente s'est terminée 
    ''' prématurement et qu'il manque des informations pour que l'AU courante soit utilisable. Cela permet de mettre en place l'environnement nécessaire.
    ''' Dans ce cas, cette fonction est appellée après la fonction d'initialisation, à la place de la pré-initialisation.
    ''' </summary>
    ''' <returns>ReadyState.Ko : Cet état provoque l'arrêt en douceur de l'AU. L'AU suivante est alors démarrée prématurement.</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        traceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'AJOUT DES LIGNES QUI SUIVENT
            Dim result As Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                traceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If
            ' Set after the common tasks and before the final ones. Mails created before this
            ' moment are never treated as the learner's work in Test or TestComplete.
            Me.dateInit = Now
            result = My.Component.InitComplete.FinalTasks()
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                traceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If
        Catch wapEx As WindowsApplicationException
            traceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException( _
                     "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                     Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x6406_InitComplete_Error
            Trace.TraceError("Error : " & myEx.ToString)
            traceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myEx
        End Try
        traceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Cette fonction est lancée afin de préparer le lancement de la Assigned Unit. Dans cette phase, on vérifie que tout est disponible et prêt avant 
    ''' de lancer le test. Cela permet notamment de vérifier que l'étape précédente s'est correctement déroulée et que l'application est bien prête à 
    ''' être testée . Par exemple, sur Excel, c'est à ce moment que l'on analyse que tous les fichiers attendus soient prêts et accessibles afin
    ''' de pouvoir être testé en cours de route. La mise à disposition des fichiers n'est pas à la charge du pré-test.
    ''' </summary>
    ''' <returns>ReadyState.Ko : Cet état provoque l'arrêt en douceur de l'AU. L'AU suivante est alors démarrée prématurement.</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim fo As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        traceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'AJOUT DES LIGNES QUI SUIVENT
            Dim result As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

            result = My.Component.PreTest.hasExplorer()
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

            ' The application is activated before the practice folder is looked up and checked.
            ApplicationManager.Activate(False)
            fo = jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts)

            result = My.Component.PreTest.FolderExists(fo)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

            ' The number of items in the practice folder is checked before looking for a specific
            ' item.
            result = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(fo)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

            ' PreTest fails if this item is missing from the practice folder. Test later builds
            ' the expected attachment names from this item's properties.
            result = My.Component.PreTest.hasCorrectItemInFolder("contact-9", fo, True)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return result

            CType(Me.pioResources, ResourceManager).DefaultStoreType = common.getCurrentAccountType()

            result = My.Component.PreTest.FinalTasks()
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                traceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
        Catch wapEx As WindowsApplicationException
            traceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException( _
                     "Une erreur est survenue durant la phase de pré-test de la classe : " & _
                     Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x6406_PreTest_Error
            Trace.TraceError("Error : " & myEx.ToString)
            traceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myEx
        End Try
        traceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Cette fonction est lancée pour le test de l'application. Dans cette phase, on teste que l'utilisateur a bien réalisé les actions attendues.
    ''' Cette fonction ne doit pas modifier le poste de travail et ne doit pas fermer l'application afin de pouvoir vérifier les actions de l'utilisateur
    ''' plusieurs fois
    ''' </summary>
    ''' <param name="result">Résultat du test</param>
    ''' <returns>ReadyState.Ko : Cet état provoque l'arrêt en douceur de l'AU. L'AU suivante est alors démarrée prématurement.</returns>
    ''' <remarks>
    ''' Cette fonction est à personnaliser en fonction de votre AU
    ''' </remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim mailNotAttachmentItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Dim mailItemAttachItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Dim mailVCF As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Dim mailMsg As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Dim contactName As String = String.Empty
        Dim userItemName As String = String.Empty

        traceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Interfaces.AssignedUnit.Result
        Try

            'Vérification du type de compte
            If CType(Me.pioResources, ResourceManager).DefaultStoreType = tools.Common.enuAccountType.None Then
                ' A score of 0 still returns Ok. Only exceptions or failed readiness checks end
                ' the unit early, never a failed attempt.
                result.Score = 0
                result.Message = CType(Me.pioResources, Base.V1.ResourceManager).GetStringValue("Html_Response_A_NotAccount")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Récupération de la liste des mails créés à partir de l'initialisation de l'AU
            listMail = getListOfNewMails()

            'Vérification de l'existence d'un nouveau mail
            If listMail.Count = 0 Then
                result.Score = 0
                result.Message = AuResources.GetStringValue("Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Recherche si un inspector est ouvert avec un mail créé dans la liste
            mailNotAttachmentItem = listMail.Find(AddressOf inspectorOpenened)
            If Not mailNotAttachmentItem Is Nothing Then
                mailNotAttachmentItem.GetInspector.Activate()
            End If

            'Récupération du nom du Contact
            userItemName = AuResources.GetStringValue("item-1")
            ' The contact name is "first last", with the first name lowercased and the last name
            ' as stored.
            contactName = AuResources.GetStringValue(userItemName + "_property_firstname").ToLower + " " + AuResources.GetStringValue(userItemName + "_property_lastname")

            'Vérification de la pièce jointe avec fichier Titre Nom.vcf
            fileAttachmentName = AuResources.GetStringValue(userItemName + "_property_title").Replace(".", " ") + " " + contactName + ".vcf"
            ' List.Find only passes the item to the predicate. The expected name therefore travels
            ' through the fileAttachmentName field, which must be set before each Find. The three
            ' searches are independent, and each returns the first matching mail or Nothing.
            mailItemAttachItem = listMail.Find(AddressOf attachmentFileName)

            'Vérification de la pièce jointe avec fichier Nom.vcf
            fileAttachmentName = contactName + ".vcf"
            mailVCF = listMail.Find(AddressOf attachmentFileName)

            'Vérification de la pièce jointe avec fichier Nom.msg
            fileAttachmentName = contactName + ".msg"
            mailMsg = listMail.Find(AddressOf attachmentFileName)

            'Pas de pièce jointe trouvée
            If mailVCF Is Nothing And mailMsg Is Nothing And mailItemAttachItem Is Nothing Then
                result.Score = 0
                result.Message = AuResources.GetStringValue("Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Pièce jointe avec le nom : Titre Nom.vcf
            If (Not mailItemAttachItem Is Nothing And mailMsg Is Nothing) Then
                mailItemAttachItem.GetInspector.Activate()
                result.Score = 0
                result.Message = AuResources.GetStringValue("Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Pièce jointe Nom.vcf
            If (Not mailVCF Is Nothing And mailMsg Is Nothing) Then
                mailVCF.GetInspector.Activate()
                result.Score = 0
                result.Message = AuResources.GetStringValue("Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            'Pièce jointe Nom.msg
            mailMsg.GetInspector.Activate()
            result.Score = 100
            result.Message = AuResources.HtmlWellDone

        Catch wapEx As WindowsApplicationException
            traceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException( _
                     "Une erreur est survenue durant la phase du test de la classe : " & _
                     Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU7x6406_Test_Error
            Trace.TraceError("Error : " & myEx.ToString)
            traceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myEx
        End Try
        traceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cette fonction est lancée après la phase d'exécution. Dans cette phase, c'est ici que nous libérons l'espace mémoire si les
    ''' ressources manipulées sont gourmandes. C'est aussi à cette moment que pouvez restaurer le profil utilisateur du poste client.
    ''' </summary>
    ''' <returns>ReadyState.Ko : Cet état provoque l'arrêt en douceur de l'AU. L'AU suivante est alors démarrée prématurement.</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Dim insp As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        traceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'AJOUT DES LIGNES QUI SUIVENT   
            Dim result As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            ' A non-Ok state here also skips restoring the user parameters.
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the common tasks fail, the registry is still restored, except when the
                ' state is Warning_Not_Restore_Profil. In both cases the method returns before the
                ' new mails are closed and before FinalTasks runs.
                If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return result
            End If

            ' The user parameters are restored before the new mails are closed. The registry
            ' values are restored only after the loop.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            listMail = getListOfNewMails()

            Dim openInspectors As New List(Of Microsoft.Office.Interop.Outlook.Inspector)
            For Each insp In ApplicationManager.Application.Inspectors
                openInspectors.Add(insp)
            Next

            For Each insp In openInspectors
                ' Only mail inspectors reported as open are examined. currentMail is set on each
                ' pass for the equalItem predicate.
                If TypeOf insp.CurrentItem Is Microsoft.Office.Interop.Outlook.MailItem AndAlso common.isInspectorOpened(insp) Then
                    currentMail = CType(insp.CurrentItem, Microsoft.Office.Interop.Outlook.MailItem)
                    If listMail.Exists(AddressOf equalItem) AndAlso common.isInspectorOpened(currentMail.GetInspector) Then
                        ' olDiscard closes the mail without saving, so the learner's draft is not
                        ' kept. Only mails created since dateInit are closed. Other open
                        ' inspectors are left alone.
                        currentMail.GetInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                    End If
                End If
            Next

            'Restauration du profil utilisateur et finalisation de l'interface
            My.Component.TestComplete.RestoreRegistryValues(userParameters)
            My.Component.TestComplete.FinalTasks(Me.Paths)

        Catch wapEx As WindowsApplicationException
            traceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException(
                     "Une erreur est survenue durant la phase du testcomplete de la classe : " &
                     Me.GetType.ToString, ex)

            myEx.ErrorNumber = enuExceptionNumber.AU7x6406_TestComplete_Error
            Trace.TraceError("Error : " & myEx.ToString)
            traceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myEx
        End Try
        traceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#Region "Mécanismes standards"

    ''' <summary>
    ''' Affecte les ressources standards et spécifiques de l'AssignedUnit à la propriété Resources
    ''' </summary>
    ''' <param name="resourceAssembly"></param>
    ''' <remarks>
    ''' Ne doit pas être modifiée
    ''' </remarks>
    Public Overrides Sub SetResource(ByVal resourceAssembly As Assembly)
        ' The nested ResourceManager must be the type assigned here. PreInit, PreTest and Test
        ' cast pioResources to it to read and write DefaultStoreType.
        Me.pioResources = New ResourceManager(Me.GetType.Name, resourceAssembly)
    End Sub

#End Region

End Class
