' Runs one Outlook exercise through the base class's phases in order: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. PreInit checks the environment and saves registry and user
' values into userParameters. Init copies two files into the working folder. InitComplete creates
' a draft mail tagged with a "JALRALOR" user property and keeps its EntryID in entryId. PreTest
' and Test find that tagged mail again through its open inspector, and Test scores its attachment.
' TestComplete closes the Office files, discards and deletes the draft through entryId, and
' restores the values saved in PreInit. Each phase wraps unexpected exceptions with its own error
' number.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Interop
Imports System.IO
Imports System.Threading


Friend Class AU7x8108
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit, and read back by the restore
    ''' calls in TestComplete. The same instance must therefore live from the first phase to the
    ''' last.
    ''' </summary>
    Dim userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Gives the recipient names for the draft in InitComplete and deletes the draft in
    ''' TestComplete.
    ''' </summary>
    Dim jalralorManager As New Tools.JalralorFolderManager
    Dim common As New Tools.Common
    Dim dialogBox As New Tools.DialogBox
    ''' <summary>
    ''' Stays empty until InitComplete saves the draft. TestComplete uses it to reopen that draft
    ''' from the Drafts store.
    ''' </summary>
    Dim entryId As String = String.Empty

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Hides the base Paths behind a narrower type by casting the base value. The setter writes
    ''' through to MyBase.Paths, so both views always share one object.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(MyBase.Paths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

    ''' <summary>
    ''' Each phase gets its own number, and they run one after another from PreInit to TestComplete.
    ''' The ErrorNumber of a wrapped exception therefore shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x8108_PreInit_Error = 74541664
        AU7x8108_Init_Error = 74541665
        AU7x8108_InitComplete_Error = 74541666
        AU7x8108_PreTest_Error = 74541667
        AU7x8108_Test_Error = 74541668
        AU7x8108_TestComplete_Error = 74541669


    End Enum
#End Region

#Region "PreInit"
    ''' <summary>
    ''' Phase de pré-init de l'AU
    ''' </summary>
    ''' <returns>Un ReadyState indiquant si l'on peut executer la phase d'initialisation</returns>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

#Region "Tasks 00 : Initialisation des RessourceManager"
            Dim rs As New ReadyState
            ' Every task returns a ReadyState. Any state other than OK ends the phase at once and
            ' is handed to the caller, so the later tasks do not run.
            rs = My.Component.PreInit.initAU(Resources) : If rs.ReadyState <> ReadyState.EnuReadyState.OK Then Return rs
#End Region

#Region "Tasks 01: Ouverture de l'application"
            rs = My.Component.PreInit.IsValidApplication() : If rs.ReadyState <> ReadyState.EnuReadyState.OK Then Return rs
#End Region

#Region "Tasks 02: Contrôle qu'aucun Dialogbox soit ouverte"
            rs = My.Component.PreInit.IsDialogBoxClosed() : If rs.ReadyState <> ReadyState.EnuReadyState.OK Then Return rs
#End Region
#Region "Tasks 03 : Sauvegarde des valeurs de la Base de Registre AU et USER"
            ' Saved before any later task changes settings. TestComplete restores them from this
            ' same userParameters object.
            My.Component.PreInit.SaveRegistryValues(userParameters)
#End Region
#Region "Tasks 04 : Tâches communes"
            rs = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths) : If rs.ReadyState <> ReadyState.EnuReadyState.OK Then Return rs
#End Region

#Region "Tasks 05 : Vérification du bon profil utilisateur"
            rs = My.Component.PreInit.isCorrectAccount() : If rs.ReadyState <> ReadyState.EnuReadyState.OK Then Return rs
#End Region
#Region "Tasks 06 : Sauvegarde des valeurs concernant l'utilisateur connecté"
            My.Component.PreInit.SaveParamUser(userParameters)
#End Region

#Region "Tasks 08 : Affichage de l'explorateur"
            ' Although its region is numbered 08, this runs before task 07. The Inbox explorer is
            ' opened and maximized before FinalTasks checks the phase.
            Common.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)
#End Region
#Region "Tasks 07 : Tâches de fin de la phase"
            rs = My.Component.PreInit.FinalTasks() : If rs.ReadyState <> ReadyState.EnuReadyState.OK Then TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit") : Return rs
#End Region





        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' A WindowsApplicationException is rethrown unchanged so it keeps its own ErrorNumber.
            ' Only other exceptions are wrapped with this phase's number.
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8108_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every checked task returned OK. The base class then decides the final
        ' state.
        Return MyBase.PreInit()

    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Phase d'initialisation de l'AU (appelé pour chaque utilisateur virtuel)
    ''' </summary>
    ''' <returns>Un ReadyState indiquant si l'on peut commencer la phase de test de l'AU</returns>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim fi As Client.Plugin.Base.Component.FileInfos

        Try
            Dim rs As New ReadyState

#Region "Tasks 00 : Tâches communes"
            rs = My.Component.Init.CommonTasks() : If rs.ReadyState <> ReadyState.EnuReadyState.OK Then TraceHelp.FinTrace(Me.GetType.ToString(), "Init") : Return rs
#End Region

#Region "Tasks 01 : Déplace le fichier dans le répertoire de travail"

            ' Both files go from the source folder to the working folder. Each FileInfos pairs a
            ' source name with a destination name, both read from resources.
            Dim fis As New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.Workingfolder}
            fi = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))


            fis.FileInfosList.Add(fi)

            fi = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_2"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_2"))
            fis.FileInfosList.Add(fi)


            Client.Plugin.Base.Component.FileSystem.FileCopy(fis, False)

            ' Shows the active explorer's current folder again after the copy.
            Common.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)
#End Region

#Region "Tasks 02 : Tâches de finalisation"
            My.Component.Init.FinalTasks()
#End Region

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8108_Init_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw newEx
        Finally
            ' Runs on every exit path, normal or exception, and drops the last FileInfos
            ' reference.
            fi = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()

    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Phase d'initCompletefinale de l'AU
    ''' </summary>
    ''' <returns>Un ReadyState indiquant si l'on peut commencer la phase de préTest de l'AU</returns>
    Public Overrides Function InitComplete() As ReadyState
        Dim mi As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            Dim rs As New ReadyState

#Region "Tasks 00 : Tâches communes"
            rs = My.Component.InitComplete.CommonTasks : If (rs.ReadyState <> ReadyState.EnuReadyState.OK) Then TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete") : Return rs
#End Region

#Region "Tasks 01 : Tâches spécifiques"

            ' A new item stays an unsaved draft until Save is called below.
            mi = My.Component.ApplicationManager.Application.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
            mi.Body = My.Component.Resources.AuResources.GetStringValue("var_mailbody")
            mi.Subject = My.Component.Resources.AuResources.GetStringValue("var_subject")
            mi.To = jalralorManager.getUserNames(My.Component.Resources.AuResources.GetStringValue("mail-5_property_from"))
            ' This user property is the tag that getObjectTaggedFromInspector searches for in
            ' PreTest, Test and TestComplete. Without it, those phases cannot find this mail.
            mi.UserProperties.Add("JALRALOR", Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)
            ' Outlook assigns an EntryID only when an item is saved, so Save must come before
            ' reading EntryID.
            mi.Save()
            entryId = mi.EntryID

            mi.Display()
            mi.GetInspector.Activate()
            mi.GetInspector.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized


            ' Finds the inspector's window handle from its caption and the class name
            ' "rctrl_renwnd32", then stores it on the ApplicationManager. The mail must already be
            ' displayed, or no such window exists.
            My.Component.ApplicationManager.ActiveInspectorHandle = dialogBox.findHwndWindow(mi.GetInspector.Caption, "rctrl_renwnd32")

#End Region

#Region "Tasks 02 : Tâches de finalisation"
            rs = My.Component.InitComplete.FinalTasks(True) : If rs.ReadyState <> ReadyState.EnuReadyState.OK Then TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete") : Return rs
#End Region

            ' After FinalTasks, this removes Windows recent-file entries that mention either
            ' copied file. The test lowercases the destination name and strips its extension. For
            ' example, a destination named "Budget.xlsx" gives "budget", so an entry
            ' "Budget.xlsx.lnk" is deleted.
            Dim recents As New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.Recent))
            If recents.Exists Then
                For Each file As FileInfo In recents.GetFiles
                    If file.Name.ToLower.Contains(Resources.GetStringValue("File_DestinationName_1").ToLower.Replace(".xlsx", "")) Or _
                       file.Name.ToLower.Contains(Resources.GetStringValue("File_DestinationName_2").ToLower.Replace(".docx", "")) Then
                        Try
                            ' A failed delete is ignored, so a locked entry cannot fail the phase.
                            file.Delete()
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If

            ' Runs the same name test on Office's own Recent folder under the roaming
            ' ApplicationData folder.
            recents = New DirectoryInfo(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft\Office\Recent"))
            If recents.Exists Then
                For Each file As FileInfo In recents.GetFiles
                    If file.Name.ToLower.Contains(Resources.GetStringValue("File_DestinationName_1").ToLower.Replace(".xlsx", "")) Or _
                       file.Name.ToLower.Contains(Resources.GetStringValue("File_DestinationName_2").ToLower.Replace(".docx", "")) Then
                        Try
                            file.Delete()
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            ' As in the other phases, a wrapped exception passes through unchanged, and anything
            ' else gets the InitComplete number.
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8108_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw newEx
        Finally
            ' Clears only this local reference. The draft itself stays open and saved for the
            ' later phases.
            mi = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Initialise toutes les variables nécessaires à la phase '!'Test' (déclaration, initialisation et édition)
    ''' </summary>
    ''' <returns>Un ReadyState indiquant si le test de l'AU peut etre déroulé</returns>
    Public Overrides Function PreTest() As ReadyState
        Dim mi As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            Dim rs As New ReadyState

#Region "Tasks 00 : Tâches communes"
            rs = My.Component.PreTest.CommonTasks : If rs.ReadyState <> ReadyState.EnuReadyState.OK Then Return rs
#End Region

#Region "Tasks 01 : Opération rs sur Récepteur"

#Region "Tasks 01.1 : contrôler qu'aucun Explorer / Inspector ne soit ouvert"
            ' A non-OK result here returns before any search for the mail.
            rs = My.Component.PreTest.hasExplorer : If rs.ReadyState <> ReadyState.EnuReadyState.OK Then Return rs

#End Region

#Region "Tasks 01.2 : Contrôler qu'un seul mail soit ouvert"
            ' Brings Outlook forward before its open inspectors are searched.
            My.Component.ApplicationManager.Activate(False)
            ' Looks for the mail carrying the JALRALOR tag that InitComplete added.
            mi = common.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
            ' The found item is checked first. A non-OK result returns before mi is used on the
            ' next line.
            rs = My.Component.PreTest.isObjectOpened(mi) : If rs.ReadyState <> ReadyState.EnuReadyState.OK Then Return rs
            mi.GetInspector.Activate()
            mi.GetInspector.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized


#End Region
#End Region

#Region "Tasks 02 : Tâches de finalisation"
            rs = My.Component.PreTest.FinalTasks() : If rs.ReadyState <> ReadyState.EnuReadyState.OK Then TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest") : Return rs
#End Region

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8108_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw newEx
        Finally
            mi = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' Reached only after FinalTasks returned OK. The base class gives the final state.
        Return MyBase.PreTest()

    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Vérifie la pièce jointe du mail, renseigne l'objet Result par rapport au succés ou echec. 
    ''' </summary>
    ''' <returns>Un ReadyState indiquant si l'on peut dérouler le test de l'AU</returns>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As ReadyState
        Dim mi As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' The result is replaced before anything else, so no score from an earlier run carries
        ' over.
        result = New AssignedUnit.[Result]()
        Try

            mi = common.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)


            ' The checks run in order: no attachment, then more than one, then a wrong name. Each
            ' failure sets score 0 and its own message. It still returns OK, because a wrong
            ' answer is a valid outcome, not a phase error.
            If mi.Attachments.Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            End If

            If mi.Attachments.Count > 1 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            End If


            ' Outlook's Attachments collection starts at 1, so index 1 is the only attachment
            ' here. The full file name, extension included, is compared without regard to case.
            ' For example, "REPORT.XLSX" matches a resource value "report.xlsx".
            If mi.Attachments(1).FileName.ToLower <> My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1").ToLower Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            End If

            ' Full marks are given only when exactly one attachment has the expected name.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8108_Test_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw newEx
        Finally
            mi = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
        ' Test returns OK itself and does not call the base Test.
        Return New ReadyState(ReadyState.EnuReadyState.OK)

    End Function

#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Tâches de fin de l'AU
    ''' </summary>
    ''' <returns>Un ReadyState sur la réussite des tâches de fin</returns>
    Public Overrides Function TestComplete() As ReadyState
        Dim mi As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            Dim rs As New ReadyState

#Region "Tasks 00 : Tâches communes"
            rs = My.Component.TestComplete.CommonTasks
            If rs.ReadyState <> ReadyState.EnuReadyState.OK Then
                ' If the common tasks fail, the registry is restored at once, unless the state
                ' asks for a dialog and a manual action. In that case the registry values are left
                ' as they are.
                If rs.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then My.Component.TestComplete.RestoreRegistryValues(userParameters)
                Return rs
            End If
#End Region

#Region "Tasks 01 : Restore User"
            My.Component.TestComplete.RestoreParamUser(userParameters)
#End Region

#Region "Tasks 02 : Fermer les fichiers MS Office"
            ' CloseFile gets the destination name without its extension, plus the application
            ' name. This Replace runs on the raw resource value and is case-sensitive, unlike the
            ' lowercased match in InitComplete.
            rs = My.Component.TestComplete.CloseFile(My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1").Replace(".xlsx", ""), "EXCEL") : If rs.ReadyState <> ReadyState.EnuReadyState.OK Then Return rs
            rs = My.Component.TestComplete.CloseFile(My.Component.Resources.AuResources.GetStringValue("File_DestinationName_2").Replace(".docx", ""), "WORD") : If rs.ReadyState <> ReadyState.EnuReadyState.OK Then Return rs
#End Region

#Region "Tasks 03 : Fermeture de Outlook"
            ' The tagged mail, if an inspector still holds it, is closed without saving. mi is
            ' Nothing when no inspector has it, and then the close is skipped.
            mi = common.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
            If Not mi Is Nothing Then mi.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
            ' The saved draft is reopened through the entryId kept in InitComplete, searched in
            ' the store that holds the default Drafts folder. It is then passed to
            ' deleteCompleteItem.
            mi = common.getItemFromId(entryId, My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDrafts).StoreID)
            jalralorManager.deleteCompleteItem(mi, "JALRALORMail108")
#End Region

#Region "Tasks 04 : Restore Registry"
            ' Runs after the mail cleanup and the user restore, and puts back the registry values
            ' saved in PreInit.
            My.Component.TestComplete.RestoreRegistryValues(userParameters)
#End Region

#Region "Tasks 05 : Tâches de fin"
            ' Hands the same Paths used in PreInit to the closing tasks.
            rs = My.Component.TestComplete.FinalTasks(Paths) : If rs.ReadyState <> ReadyState.EnuReadyState.OK Then Return rs
#End Region
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x8108_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Reached only when every checked task returned OK. The base class gives the final state.
        Return MyBase.TestComplete()

    End Function

#End Region


End Class
