' An Outlook exercise unit that builds a practice folder under the Inbox, opens one tagged mail
' maximised, and later grades the single reply window the user opened from it by its To and CC
' recipients. The framework calls the lifecycle methods PreInit, Init, InitComplete, PreTest, Test
' and TestComplete; each returns a ReadyState, and any check that is not Ok is handed straight
' back. State is carried between phases in fields: oUserParameters is filled in PreInit and
' restored in TestComplete, and mailSubject is captured in InitComplete and read by Test. The
' account type is stored on the nested ResourceManager and picks both the question HTML and the
' no-account answer. Unexpected exceptions are wrapped in a WindowsApplicationException that
' carries a per-phase error number.
#Region "Imports"
Imports System.Reflection
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports OfficeInterop = Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions
#End Region

Friend Class AU7x6109
    Inherits AssignedUnitModel

#Region "Class Fields"
    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit and passed to RestoreParamUser and
    ''' RestoreRegistryValues in TestComplete, so the same instance must survive the whole
    ''' lifecycle.
    ''' </summary>
    Private oUserParameters As New UserParameters
    ''' <summary>
    ''' Creates, looks up, views and tags the exercise folder and its items; the phases look the
    ''' folder up again through it each time rather than keeping a reference.
    ''' </summary>
    Private jalralorManager As New JalralorFolderManager
    Private oCommon As New Tools.Common
    ''' <summary>
    ''' Used only to find the window handle of the inspector that shows the opened mail.
    ''' </summary>
    Private oDialogBox As New DialogBox
    ''' <summary>
    ''' Subject of the "mail-4" item, set in InitComplete; Test appends it to the reply caption
    ''' prefix to recognise reply windows, so InitComplete must have run before Test.
    ''' </summary>
    Private mailSubject As String
#End Region

#Region "Classes Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            '<remarks>
            'Pour les unités assignées génériques, la propriété Guid n'est pas renseignée.
            'C'est utilisé entre autre par la fonction getObjectAssignedUnit de la classe Mediaplus.Component.Xml.XMLFile
            '</remarks>
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base property to expose the Outlook-specific Paths type; the getter casts the
    ''' base value, so the base must hold an Outlook.Component.Paths or DirectCast throws
    ''' InvalidCastException.
    ''' </summary>
    Protected Shadows Property Paths() As Outlook.Component.Paths
        Get
            Return DirectCast(MyBase.Paths, Outlook.Component.Paths)
        End Get
        Set(ByVal value As Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Error numbers set on the wrapping exception, one per phase or helper, so a logged failure
    ''' shows which step failed.
    ''' </summary>
    Friend Enum enuExceptionNumber

        ' Codes Assigned Unit : 42 506 500 à 42 506 999

        AU7x6109_PreInit_Error = 42506507
        AU7x6109_Init_Error = 42506508
        AU7x6109_InitComplete_Error = 42506509
        AU7x6109_PreTest_Error = 42506510
        AU7x6109_Test_Error = 42506511
        AU7x6109_TestComplete_Error = 42506512
        AU7x6109_getResponseMailFromInspector_Error = 42506513
        AU7x6109_closeAllResponseWindow_Error = 42506514

    End Enum
#End Region

#Region "AU Methods"

    ''' <summary>
    ''' Runs the pre-initialisation checks in a fixed order, each able to stop the phase, then saves
    ''' user settings, records the account type and shows the Inbox; only when everything is Ok does
    ''' it return the base PreInit result.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim oResult As AssignedUnit.ReadyState

        TraceHelp.debutTrace(Me.GetType().ToString, "PreInit")

        Try

            'Lancement des tâches Pré Init
            oResult = My.Component.PreInit.initAU(Resources)
            ' A non-Ok state ends the phase here and is returned unchanged, so later steps such as
            ' saving settings do not run.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oResult
            End If

            'Test de la précense de l'application
            oResult = My.Component.PreInit.IsValidApplication
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oResult
            End If

            'Test si la dialogBox existe
            oResult = My.Component.PreInit.IsDialogBoxClosed()
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oResult
            End If

            'Récupération des paramètres de l'utilisateur
            My.Component.PreInit.SaveRegistryValues(oUserParameters)

            'Lancement des tâches Pré Init communes
            oResult = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oResult
            End If


            'Renseignement de la variable "DefaultStoreType" de la classe "ResourceManager"
            DirectCast(pioResources, ResourceManager).DefaultStoreType = oCommon.getCurrentAccountType()

            oResult = My.Component.PreInit.isCorrectAccount()
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oResult
            End If

            'Sauvegarde des paramètres utilisateurs dans le classe "UserParameters"
            My.Component.PreInit.SaveParamUser(oUserParameters)
            '---------------------------------------------------------------------

            'Crée la racine et les dossiers
            oCommon.displayExplorer(OfficeInterop.Outlook.OlDefaultFolders.olFolderInbox, OfficeInterop.Outlook.OlWindowState.olMaximized)

            'Lancement des tâches finales
            oResult = My.Component.PreInit.FinalTasks()
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.finTrace(Me.GetType().ToString, "PreInit")
                Return oResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.finTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch ex As Exception

            Dim oSystemException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            oSystemException.ErrorNumber = enuExceptionNumber.AU7x6109_PreInit_Error
            Trace.TraceError("Error : " & oSystemException.ToString)

            TraceHelp.finTrace(Me.GetType().ToString, "PreInit")
            Throw oSystemException

        End Try

        TraceHelp.finTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when every check was Ok; the base PreInit result is returned instead of the
        ' FinalTasks result.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the exercise's source file into the working folder, then creates the exercise folder
    ''' under the Inbox, fills it with items using Paths and displays it.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oResult As AssignedUnit.ReadyState
        Dim oMAPIFolder As OfficeInterop.Outlook.MAPIFolder = Nothing
        Dim oFileInfos As FileInfos
        Dim oFoldInfos, oOtherFoldInfos As FolderInfos

        TraceHelp.debutTrace(Me.GetType().ToString, "Init")

        Try

            oResult = My.Component.Init.CommonTasks()
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.finTrace(Me.GetType().ToString, "Init")
                Return oResult
            End If

            'Init des FilesInfos et FolderInfos
            oFoldInfos = New FolderInfos
            oFoldInfos.SourceFolder = Paths.SourceFilePath
            oFoldInfos.DestinationFolder = Paths.Workingfolder

            ' One FileInfos pairs the source name and destination name read from resources; it is
            ' the only entry in the list, so exactly one file is copied from SourceFilePath to
            ' Workingfolder.
            oFileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), _
                                       My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            oFoldInfos.FileInfosList.Add(oFileInfos)

            'COPY DES FICHIERS SOURCE EN LOCAL
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFoldInfos, False)

            ' The folder is created before it is fetched, and it must be fetched before items can
            ' be created in it; this order cannot be changed.
            jalralorManager.createJalralorExerciseFolder(OfficeInterop.Outlook.OlDefaultFolders.olFolderInbox)
            oMAPIFolder = jalralorManager.getJalralorExerciseFolder(OfficeInterop.Outlook.OlDefaultFolders.olFolderInbox)
            jalralorManager.createJalralorItems(oMAPIFolder, Paths)

            oCommon.displayFolder(oMAPIFolder)

            'Lancement des tâches finales
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.finTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception

            Dim oSystemException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            oSystemException.ErrorNumber = enuExceptionNumber.AU7x6109_Init_Error
            Trace.TraceError("Error : " & oSystemException.ToString)

            TraceHelp.finTrace(Me.GetType().ToString, "Init")
            Throw oSystemException

        Finally
            oFoldInfos = Nothing
            oFileInfos = Nothing
            ' Assigned only here; it is declared alongside oFoldInfos but never used otherwise.
            oOtherFoldInfos = Nothing
        End Try
        TraceHelp.finTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Closes any reply windows left from an earlier run, sets the folder view, opens the "mail-4"
    ''' item maximised, and records its subject and inspector handle for the test.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oResult As AssignedUnit.ReadyState
        Dim oMail As OfficeInterop.Outlook.MailItem = Nothing
        Dim oMAPIFolder As OfficeInterop.Outlook.MAPIFolder = Nothing

        TraceHelp.debutTrace(Me.GetType().ToString, "InitComplete")

        Try

            oResult = My.Component.InitComplete.CommonTasks()
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.finTrace(Me.GetType().ToString, "InitComplete")
                Return oResult
            End If

            ' Runs before the mail is opened, so stale reply windows with the same caption are not
            ' counted later by Test.
            closeAllResponseWindow()

            ' Applies to the active explorer's current folder, which is the exercise folder that
            ' Init displayed, sorted by received date.
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, JalralorFolderManager.viewType.messageView, JalralorFolderManager.sort.byReceivedDate, True)

            oMAPIFolder = jalralorManager.getJalralorExerciseFolder(OfficeInterop.Outlook.OlDefaultFolders.olFolderInbox)
            ' The mail is found by its tag within the exercise folder, not by its subject; its
            ' subject is read from the item itself a few lines below.
            oMail = jalralorManager.getObjectTaggedFromFolder("mail-4", oMAPIFolder)
            oMail.Display()
            oMail.GetInspector.Activate()
            oMail.GetInspector.WindowState = OfficeInterop.Outlook.OlWindowState.olMaximized

            'Recupere le sujet du mail qui servira de base pour l'identification
            'des fenetre de réponse
            mailSubject = oMail.Subject

            ' Looks the window up by the inspector caption and the window class "rctrl_renwnd32",
            ' and stores the handle on the application manager for the framework.
            My.Component.ApplicationManager.ActiveInspectorHandle = oDialogBox.findHwndWindow(oMail.GetInspector.Caption, "rctrl_renwnd32")

            ' Empties the working folder that Init copied the source file into.
            oCommon.emptyTheFolder(Paths.Workingfolder)

            'Lancement des tâches finales
            oResult = My.Component.InitComplete.FinalTasks()
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.finTrace(Me.GetType().ToString, "InitComplete")
                Return oResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.finTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception

            Dim oSystemException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            oSystemException.ErrorNumber = enuExceptionNumber.AU7x6109_InitComplete_Error
            Trace.TraceError("Error : " & oSystemException.ToString)

            TraceHelp.finTrace(Me.GetType().ToString, "InitComplete")
            Throw oSystemException

        Finally
            oMAPIFolder = Nothing
        End Try
        TraceHelp.finTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Checks that an explorer exists, brings the application forward, and checks that the exercise
    ''' folder exists, has the expected item count and still holds the "mail-4" item. It then
    ''' refreshes the account type.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oResult As AssignedUnit.ReadyState
        Dim oMAPIFolder As OfficeInterop.Outlook.MAPIFolder = Nothing
        Dim oMail As OfficeInterop.Outlook.MailItem = Nothing

        TraceHelp.debutTrace(Me.GetType().ToString, "PreTest")

        Try

            oResult = My.Component.PreTest.CommonTasks()
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oResult
            End If

            oResult = My.Component.PreTest.hasExplorer()
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oResult
            End If

            My.Component.ApplicationManager.Activate(False)

            oMAPIFolder = jalralorManager.getJalralorExerciseFolder(OfficeInterop.Outlook.OlDefaultFolders.olFolderInbox)

            oResult = My.Component.PreTest.FolderExists(oMAPIFolder)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oResult
            End If

            ' Each folder check runs only if the previous one passed, so the item-count check
            ' never sees a missing folder.
            oResult = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(oMAPIFolder)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oResult
            End If

            oResult = My.Component.PreTest.hasCorrectItemInFolder("mail-4", oMAPIFolder, True)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oResult
            End If

            'Renseignement de la variable "DefaultStoreType" de la classe "ResourceManager"
            'pour que les fichier html aient le bon texte dans la page 1
            DirectCast(pioResources, ResourceManager).DefaultStoreType = oCommon.getCurrentAccountType()

            'Lancement des tâches finales
            oResult = My.Component.PreTest.FinalTasks()
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.finTrace(Me.GetType().ToString, "PreTest")
                Return oResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.finTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception

            Dim oSystemException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            oSystemException.ErrorNumber = enuExceptionNumber.AU7x6109_PreTest_Error
            Trace.TraceError("Error : " & oSystemException.ToString)

            TraceHelp.finTrace(Me.GetType().ToString, "PreTest")
            Throw oSystemException

        End Try

        TraceHelp.finTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades the attempt: score 0 with no account, no reply window, several reply windows, or
    ''' wrong recipients; otherwise 100. Every graded outcome still returns an Ok ReadyState, and
    ''' only exceptions signal failure.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oMailItem As OfficeInterop.Outlook.MailItem = Nothing
        Dim oInspectorMailItem As OfficeInterop.Outlook.MailItem = Nothing
        Dim oMailItemResponseList As List(Of OfficeInterop.Outlook.MailItem)
        Dim oStrToAddList As New List(Of String)


        TraceHelp.debutTrace(Me.GetType().ToString, "Test")

        ' A fresh Result is assigned before any check, so the caller always gets a new object,
        ' even when an exception is thrown later.
        result = New Interfaces.AssignedUnit.Result

        Try
            'Si l'utilisateur n'a pas de compte outlook ou de compte jalralor alors on renvoi 0
            If DirectCast(pioResources, ResourceManager).DefaultStoreType = Tools.Common.enuAccountType.None Then
                result.Score = 0
                result.Message = pioResources.GetStringValue("Html_Response_A_NoAccount")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Récupération de(s) la fenêtre(s) de réponse ouverte(s)
            oMailItemResponseList = getResponseMailFromInspector(mailSubject)

            'Sauvegarde des fichiers réponse
            oMailItemResponseList.ForEach(AddressOf addDelProperty)

            ' Zero replies gives message A and more than one gives message C; only exactly one
            ' reply goes on to the recipient checks.
            If oMailItemResponseList.Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf oMailItemResponseList.Count > 1 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else

                oInspectorMailItem = oMailItemResponseList.Item(0)
                oInspectorMailItem.GetInspector.Activate()
                'Test pour voir si les 4 contacts manquants sont presents dans la champ demandé
                'Des qu'un manque => Score 0
                oStrToAddList.AddRange((oInspectorMailItem.To.ToLower.Replace(" ", "")).Split(";"c))
                ' Or evaluates all four lookups, unlike OrElse; a single missing contact is enough
                ' to give score 0 with message B.
                If (Not oStrToAddList.Contains(My.Component.Resources.AuResources.GetStringValue("contact-1_property_name").ToLower.Replace(" ", "")) Or _
                    Not oStrToAddList.Contains(My.Component.Resources.AuResources.GetStringValue("contact-3_property_name").ToLower.Replace(" ", "")) Or _
                    Not oStrToAddList.Contains(My.Component.Resources.AuResources.GetStringValue("contact-2_property_name").ToLower.Replace(" ", "")) Or _
                    Not oStrToAddList.Contains(My.Component.Resources.AuResources.GetStringValue("contact-5_property_name").ToLower.Replace(" ", ""))) Then
                    result.Score = 0
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                ' CC is compared as one whole normalised string, so it must hold exactly the one
                ' contact: "a; b" becomes "a;b" and fails even if one of the names matches. A CC
                ' of Nothing also fails.
                If Not (oInspectorMailItem.CC Is Nothing) Then
                    If Not (oInspectorMailItem.CC.ToLower.Replace(" ", "") = My.Component.Resources.AuResources.GetStringValue("contact-4_property_name").ToLower.Replace(" ", "")) Then
                        result.Score = 0
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Else
                    result.Score = 0
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Reached only when all four To contacts are present and CC is exactly the fourth
                ' contact.
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.finTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception

            Dim oSystemException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            oSystemException.ErrorNumber = enuExceptionNumber.AU7x6109_Test_Error
            Trace.TraceError("Error : " & oSystemException.ToString)

            TraceHelp.finTrace(Me.GetType().ToString, "Test")
            Throw oSystemException
        Finally
            oMailItem = Nothing
            oStrToAddList = Nothing
            oMailItemResponseList = Nothing
        End Try

        TraceHelp.finTrace(Me.GetType().ToString, "Test")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores what PreInit saved, closes reply windows without saving, removes the exercise view
    ''' and runs the final tasks with Paths.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim oResult As AssignedUnit.ReadyState
        Dim oMAPIFolder As OfficeInterop.Outlook.MAPIFolder = Nothing

        TraceHelp.debutTrace(Me.GetType().ToString, "TestComplete")

        Try

            oResult = My.Component.TestComplete.CommonTasks()
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks is not Ok, registry values are still restored, except for
                ' ShowDialogAndWaitForManualAction, where they are left untouched before
                ' returning.
                If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(oUserParameters)
                End If
                Return oResult
            End If

            ' User parameters are restored first; reply windows are closed and the view deleted
            ' before the registry values are put back.
            My.Component.TestComplete.RestoreParamUser(oUserParameters)

            closeAllResponseWindow()

            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(OfficeInterop.Outlook.OlDefaultFolders.olFolderInbox))

            My.Component.TestComplete.RestoreRegistryValues(oUserParameters)


            My.Component.TestComplete.FinalTasks(Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.finTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception

            Dim oSystemException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            oSystemException.ErrorNumber = enuExceptionNumber.AU7x6109_TestComplete_Error
            Trace.TraceError("Error : " & oSystemException.ToString)

            TraceHelp.finTrace(Me.GetType().ToString, "TestComplete")
            Throw oSystemException

        End Try

        TraceHelp.finTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#Region "Functions"

    ''' <summary>
    ''' Scans every open inspector, late-bound through Object, for captions that start with the
    ''' lower-cased "var_responseCaption" resource, a space and the lower-cased subject. For
    ''' example, a prefix "P" and subject "S" match any caption starting with "p s". Each matching
    ''' mail item is saved and then returned, and inspectors showing a non-mail item are skipped.
    ''' </summary>
    Private Function getResponseMailFromInspector(ByVal sSubject As String) As List(Of OfficeInterop.Outlook.MailItem)
        Dim oInspector As Object
        Dim oMailItems As New List(Of OfficeInterop.Outlook.MailItem)
        Dim oMAPIFolder As OfficeInterop.Outlook.MAPIFolder
        TraceHelp.debutTrace(Me.GetType().ToString, "getResponseMailFromInspector")

        Try
            ' If sSubject is Nothing, the ToLower call on it throws, and the error is wrapped with
            ' this helper's number.
            For Each oInspector In My.Component.ApplicationManager.Application.Inspectors

                If oInspector.Caption.ToLower.StartsWith(My.Component.Resources.AuResources.GetStringValue("var_responseCaption").ToLower + " " + sSubject.ToLower) Then
                    If TypeOf (oInspector.CurrentItem) Is OfficeInterop.Outlook.MailItem Then
                        DirectCast(oInspector.CurrentItem, OfficeInterop.Outlook.MailItem).Save()
                        oMailItems.Add(oInspector.CurrentItem)
                    End If
                End If

            Next

        Catch ex As WindowsApplicationException
            TraceHelp.finTrace(Me.GetType().ToString, "getResponseMailFromInspector")
            Throw
        Catch ex As Exception
            Dim oSystemException As New WindowsApplicationException("Une erreur est survenue durant la phase du getResponseMailFromInspector de la classe : " & Me.GetType().ToString, ex)
            oSystemException.ErrorNumber = enuExceptionNumber.AU7x6109_getResponseMailFromInspector_Error
            Trace.TraceError("Error : " & oSystemException.ToString)
            TraceHelp.finTrace(Me.GetType().ToString, "getResponseMailFromInspector")
            Throw oSystemException
        Finally
            ' The variable cleared here is never assigned in this method.
            oMAPIFolder = Nothing
        End Try
        TraceHelp.finTrace(Me.GetType().ToString, "getResponseMailFromInspector")
        Return oMailItems
    End Function

    ''' <summary>
    ''' Closes, with olDiscard so nothing is saved, every inspector whose caption starts with the
    ''' reply prefix and the "mail-4" subject from resources. It does not depend on mailSubject, so
    ''' it can run at the start of InitComplete before that field is set.
    ''' </summary>
    Public Sub closeAllResponseWindow()
        Dim i As Integer
        Dim oInspector As Object

        TraceHelp.debutTrace(Me.GetType().ToString, "closeAllResponseWindow")

        Try
            ' The whole collection is walked twice, so a matching window that the first pass did
            ' not close gets a second chance.
            For i = 1 To 2
                For Each oInspector In My.Component.ApplicationManager.Application.Inspectors

                    If oInspector.Caption.ToLower.StartsWith(Resources.GetStringValue("var_responseCaption").ToLower + " " + Resources.GetStringValue("mail-4_property_subject").ToLower) Then
                        oInspector.Close(OfficeInterop.Outlook.OlInspectorClose.olDiscard)
                    End If
                Next

            Next
        Catch ex As WindowsApplicationException
            TraceHelp.finTrace(Me.GetType().ToString, "closeAllResponseWindow")
            Throw
        Catch ex As Exception
            Dim oSystemException As New WindowsApplicationException("Une erreur est survenue durant la phase du closeAllResponseWindow de la classe : " & Me.GetType().ToString, ex)
            oSystemException.ErrorNumber = enuExceptionNumber.AU7x6109_closeAllResponseWindow_Error
            Trace.TraceError("Error : " & oSystemException.ToString)
            TraceHelp.finTrace(Me.GetType().ToString, "closeAllResponseWindow")
            Throw oSystemException
        End Try

        TraceHelp.finTrace(Me.GetType().ToString, "closeAllResponseWindow")
    End Sub

    ''' <summary>
    ''' Tags a reply with the property "JALRALORMail109" and saves it so the tag is kept.
    ''' </summary>
    Private Sub addDelProperty(ByVal mail As OfficeInterop.Outlook.MailItem)
        ' Called from Test through ForEach on each reply found, before the count or recipients are
        ' checked.
        jalralorManager.addDeleteProperty(mail, "JALRALORMail109")
        mail.Save()
    End Sub

#End Region

#Region "Surcharge de la class Resource pour mettre la version HTML de la question"
    ''' <summary>
    ''' Replaces the base resource manager with the nested subclass, keyed by the runtime type name.
    ''' The DirectCasts to ResourceManager in PreInit, PreTest and Test depend on this having been
    ''' called first, or they throw.
    ''' </summary>
    Public Overrides Sub SetResource(ByVal resourceAssembly As Assembly)
        Me.pioResources = New ResourceManager(Me.GetType().Name, resourceAssembly)

    End Sub


    ''' <summary>
    ''' Extends the base resource manager with an account type that decides which question HTML is
    ''' served.
    ''' </summary>
    Public Class ResourceManager
        Inherits Client.Plugin.Base.V1.AssignedUnit.ResourceManager

        'Renseigné dans la procédure PreTest
        Private eAccountType As Tools.Common.enuAccountType

        ''' <summary>
        ''' Starts at Exchange, so until PreInit overwrites it, HtmlQuery returns the normal
        ''' question and Test does not take the no-account branch.
        ''' </summary>
        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As Assembly)
            MyBase.New(typeName, resourceAssembly)
            eAccountType = Tools.Common.enuAccountType.Exchange
        End Sub

        Public Overrides ReadOnly Property HtmlQuery() As String
            Get

                ' Only None switches to the no-account question; every other account type gets
                ' "Html_Query".
                If DefaultStoreType = Tools.Common.enuAccountType.None Then
                    Return Me.GetStringValue("Html_Query_NoAccount")
                Else
                    Return Me.GetStringValue("Html_Query")
                End If
            End Get
        End Property

        ''' <summary>
        ''' Written in both PreInit and PreTest from getCurrentAccountType, and read by HtmlQuery
        ''' and Test.
        ''' </summary>
        Public Property DefaultStoreType() As Tools.Common.enuAccountType
            Get
                Return eAccountType
            End Get
            Set(ByVal value As Tools.Common.enuAccountType)
                eAccountType = value
            End Set
        End Property
    End Class

#End Region

End Class
