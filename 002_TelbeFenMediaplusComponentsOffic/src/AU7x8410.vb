' Runs one graded step of a mail-client exercise through the plugin lifecycle: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, where a phase hands back its ReadyState early
' whenever a shared check is not Ok. Init builds the exercise folder and loads four sample
' messages whose EntryIDs stay in fields until PreTest checks them and TestComplete deletes them.
' InitComplete snapshots the Inbox views, applies the JALRALOR view and rewrites its XML so
' conversation grouping starts switched off. Test then reads the pressed state of two conversation
' commands to score the learner. The nested ResourceManager's flag, refreshed in InitComplete and
' PreTest, selects which question and answer texts are shown.
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports System.Xml
Imports System.Xml.XPath
Imports System.Reflection
Imports System.ComponentModel
Imports TelbeFen.Common.Tools
Imports TelbeFen.Common.Exceptions
Imports System.Threading
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Core
Imports System.IO
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools

''' <summary>
''' One step of a mail-client training exercise. createJalralorItems410 stores the EntryIDs of
''' four sample messages, and PreTest and TestComplete read them back. InitComplete records the
''' learner's views before they change, and TestComplete restores them.
''' </summary>
Friend Class AU7x8410
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit and read back by RestoreParamUser
    ''' and RestoreRegistryValues in TestComplete, so the same instance has to survive across all
    ''' phases.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Creates, finds and deletes the exercise folder under the Inbox and its JALRALOR view; Init,
    ''' InitComplete, PreTest and TestComplete all go through this one instance.
    ''' </summary>
    Private jalralorManager As New Tools.JalralorFolderManager
    Private common As New Tools.Common
    Private dialogBox As New Tools.DialogBox
    ''' <summary>
    ''' Set by getListViews in InitComplete, one {folder name, view name, view XML} row per folder;
    ''' restoreInitViews iterates it in TestComplete, so TestComplete expects InitComplete to have
    ''' reached that assignment.
    ''' </summary>
    Private initListView As List(Of String())
    ''' <summary>
    ''' EntryIDs set by createJalralorItems410: idMail1 and idMail2 belong to messages 1 and 2 moved
    ''' into the exercise folder, idMailSent1 and idMailSent2 to messages 3 and 4 moved into Sent
    ''' Items.
    ''' </summary>
    Private idMailSent1 As String
    Private idMailSent2 As String
    Private idMail1 As String
    Private idMail2 As String

    ''' <summary>
    ''' Adds a conversations-enabled switch on top of the base resource manager; SetResource
    ''' installs this type, and the casts in InitComplete, PreTest and Test rely on it.
    ''' </summary>
    Public Class ResourceManager

        Inherits TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager

        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As Reflection.Assembly)

            MyBase.New(typeName, resourceAssembly)

        End Sub

        Public Overrides ReadOnly Property HtmlQuery() As String
            Get

                ' For example, after InitComplete stores False the query text comes from key
                ' Html_Query_ConversationsNotEnabled; while True it comes from Html_Query.
                If Not isConversationsEnabled() Then
                    Return GetStringValue("Html_Query_ConversationsNotEnabled")
                Else
                    Return GetStringValue("Html_Query")
                End If
            End Get
        End Property

        Public Property isConversationsEnabled() As Boolean
            Get
                Return _isConversationsEnabled
            End Get
            Set(ByVal value As Boolean)
                _isConversationsEnabled = value
            End Set
        End Property
        ''' <summary>
        ''' Starts True, so any query read before InitComplete sets the flag gets the standard
        ''' Html_Query text.
        ''' </summary>
        Private _isConversationsEnabled As Boolean = True
    End Class

    ''' <summary>
    ''' One number per lifecycle phase, attached to the WindowsApplicationException that wraps any
    ''' other exception raised in that phase.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x8410_PreInit_Error = 74542033
        AU7x8410_Init_Error = 74542034
        AU7x8410_InitComplete_Error = 74542035
        AU7x8410_PreTest_Error = 74542036
        AU7x8410_Test_Error = 74542037
        AU7x8410_TestComplete_Error = 74542038
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with a typed view; the CType throws InvalidCastException if the
    ''' stored object is not a Component.Paths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(MyBase.Paths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

    ''' <summary>
    ''' Prepares the exercise content: shared init tasks, the exercise folder, the four sample
    ''' messages, then shows that folder before the final tasks.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        Dim enifolder As MAPIFolder = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' A non-Ok result from the shared tasks is handed straight back, so no folder or
            ' message is created in that case.
            Dim result As ReadyState = My.Component.Init.CommonTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

                Return result

            End If

            Dim folderinfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            folderinfos.SourceFolder = Paths.SourceFilePath
            folderinfos.DestinationFolder = Paths.Workingfolder
            ' The returned folder is the move target for messages 1 and 2 and the folder displayed
            ' afterwards.
            enifolder = jalralorManager.createJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)


            ' On Ferme les fenetres Outlook pour ne pas avoir de problemes avec les éléments en lecture
            Dim inspector As Microsoft.Office.Interop.Outlook.Inspector

            ' Counts down because closing an inspector removes it from the 1-based Inspectors
            ' collection; counting up would skip the inspector that slides into the closed slot.
            For inspectorIndex As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                inspector = My.Component.ApplicationManager.Application.Inspectors(inspectorIndex)
                If TypeOf (inspector.CurrentItem) Is Microsoft.Office.Interop.Outlook.MailItem Then
                    ' Closed with olSave so changes in open mail windows are kept, and so that no
                    ' open mail remains for the ActiveInspector polling in createJalralorItems410
                    ' to pick up.
                    inspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olSave)
                End If
            Next

            ' Has to run after the inspectors are closed: it finds each new message through
            ' ActiveInspector and a subject match.
            createJalralorItems410(enifolder, Paths)

            common.displayFolder(enifolder)

            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As System.Exception
            Dim appEx As New WindowsApplicationException( _
               "Une erreur est survenue durant la phase d'initialisation de la classe : " _
               & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU7x8410_Init_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw appEx

        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Rewrites the XML of the active explorer's current view: conversation-related arrangement
    ''' settings are reset and the sort is replaced by a single received-date order, then the view
    ''' is saved and applied.
    ''' </summary>
    Private Sub disableConversations()

        ' The assignment expects the current view to be a TableView; InitComplete calls this right
        ' after applying the JALRALOR table view.
        Dim activeTableView As TableView = My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView

        Dim xmlDoc As New XmlDocument
        xmlDoc.LoadXml(activeTableView.XML)

        ' The conversation settings are edited only when an arrangement element exists; without
        ' one, only groupby and orderby below are rewritten.
        If xmlDoc.DocumentElement.SelectSingleNode("arrangement") IsNot Nothing Then

            Dim arrangementNode As XmlNode = xmlDoc.DocumentElement.SelectSingleNode("arrangement")

            If arrangementNode.SelectSingleNode("alwaysexpandconversations") Is Nothing Then
                ' alwaysexpandconversations ends up holding the text 0 whether it was missing
                ' (created) or present (its first child overwritten).
                arrangementNode.AppendChild(xmlDoc.CreateElement("alwaysexpandconversations")).AppendChild(xmlDoc.CreateTextNode("0"))
            Else
                ' Assumes the existing element already has a text child; FirstChild is Nothing on
                ' an empty element.
                arrangementNode.SelectSingleNode("alwaysexpandconversations").FirstChild.Value = "0"
            End If

            ' upgradetoconv is removed when present and not recreated.
            If arrangementNode.SelectSingleNode("upgradetoconv") IsNot Nothing Then
                arrangementNode.RemoveChild(arrangementNode.SelectSingleNode("upgradetoconv"))
            End If

            If arrangementNode.SelectSingleNode("collapseclient") IsNot Nothing Then
                ' collapseclient ends with the same text value in all three cases: overwritten,
                ' filled in when empty, or created when missing.
                If arrangementNode.SelectSingleNode("collapseclient").ChildNodes.Count <> 0 Then
                    arrangementNode.SelectSingleNode("collapseclient").FirstChild.Value = "01000000"
                Else
                    arrangementNode.SelectSingleNode("collapseclient").AppendChild(xmlDoc.CreateTextNode("01000000"))
                End If
            Else
                arrangementNode.AppendChild(xmlDoc.CreateElement("collapseclient")).AppendChild(xmlDoc.CreateTextNode("01000000"))
            End If

            ' collapseconv is left as an empty element: its first child is removed if it has one,
            ' or it is created empty.
            If arrangementNode.SelectSingleNode("collapseconv") IsNot Nothing Then
                If arrangementNode.SelectSingleNode("collapseconv").ChildNodes.Count > 0 Then
                    arrangementNode.SelectSingleNode("collapseconv").RemoveChild(arrangementNode.SelectSingleNode("collapseconv").FirstChild)
                End If
            Else
                arrangementNode.AppendChild(xmlDoc.CreateElement("collapseconv"))
            End If

        End If

        ' Bug dans la vue orderby

        If xmlDoc.DocumentElement.SelectSingleNode("groupby") IsNot Nothing Then
            ' groupby and the existing orderby are both removed so the orderby built next is the
            ' only sort rule in the view.
            xmlDoc.DocumentElement.RemoveChild(xmlDoc.DocumentElement.SelectSingleNode("groupby"))
        End If

        If xmlDoc.DocumentElement.SelectSingleNode("orderby") IsNot Nothing Then
            xmlDoc.DocumentElement.RemoveChild(xmlDoc.DocumentElement.SelectSingleNode("orderby"))
        End If

        ' Builds orderby/order with heading from resource var_fieldName, property
        ' urn:schemas:httpmail:datereceived, type datetime and sort desc, so the newest received
        ' message is listed first.
        Dim elem = xmlDoc.DocumentElement.AppendChild(xmlDoc.CreateElement("orderby")).AppendChild(xmlDoc.CreateElement("order"))

        elem.AppendChild(xmlDoc.CreateElement("heading")).AppendChild(xmlDoc.CreateTextNode(My.Component.Resources.AuResources.GetStringValue("var_fieldName")))
        elem.AppendChild(xmlDoc.CreateElement("prop")).AppendChild(xmlDoc.CreateTextNode("urn:schemas:httpmail:datereceived"))
        elem.AppendChild(xmlDoc.CreateElement("type")).AppendChild(xmlDoc.CreateTextNode("datetime"))
        elem.AppendChild(xmlDoc.CreateElement("sort")).AppendChild(xmlDoc.CreateTextNode("desc"))

        ' Nothing reaches the explorer until this assignment; the edits above change only the
        ' in-memory XmlDocument.
        activeTableView.XML = xmlDoc.OuterXml

        ' On sauvegarde la vue modifiée et on l'applique dans Outlook ( sinon on doit changer de dossier puis revenir)
        activeTableView.Save()
        activeTableView.Apply()

    End Sub

    ''' <summary>
    ''' Runs checks and saves in a fixed order, handing back the first non-Ok ReadyState; registry
    ''' values are saved before the shared tasks and user parameters after the account check.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim result As ReadyState

        Try


            ' Resources is passed in first, before any of the checks below run.
            result = My.Component.PreInit.initAU(Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            result = My.Component.PreInit.IsValidApplication()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            'On teste si l'utilisateur a une boite de dialogue ouverte, que l'utilisateur a fermé
            result = My.Component.PreInit.IsDialogBoxClosed()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' Saved at this point so TestComplete can restore them even on its early-exit path,
            ' which calls RestoreRegistryValues.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' Receives the application process name from the resources together with the typed
            ' Paths.
            result = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' A wrong account stops pre-initialisation before user parameters are saved or the
            ' explorer is opened.
            result = My.Component.PreInit.isCorrectAccount()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' On save les param utilisateur qui seront restaurés dans le testComplete
            My.Component.PreInit.SaveParamUser(userParameters)

            ' On ouvre l'explorer
            common.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)

            ' Only this return traces the exit; the other early returns leave without FinTrace.
            result = My.Component.PreInit.FinalTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As System.Exception
            Dim appEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU7x8410_PreInit_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw appEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Records the views to restore, switches the current folder to the JALRALOR view, records
    ''' whether conversations are available, then rewrites that view to turn conversation grouping
    ''' off.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' A non-Ok result stops here before any view is recorded, so initListView stays unset.
            Dim result = My.Component.InitComplete.CommonTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If

            ' On récupère les vues à restaurer
            initListView = getListViews()

            ' On affiche le dossier
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, Tools.JalralorFolderManager.viewType.messageView, Tools.JalralorFolderManager.sort.byReceivedDate, True)
            ' This is read after the JALRALOR view is applied. GetEnabledMso reports whether
            ' the ShowInConversations command is available in this folder. When it is False,
            ' HtmlQuery and Test switch to the not-enabled texts.
            CType(pioResources, ResourceManager).isConversationsEnabled = My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.GetEnabledMso("ShowInConversations")

            ' Must come after applyFolderView, because it edits whatever view is current in the
            ' active explorer; the availability flag is also read before this rewrite.
            disableConversations()

            ' FinalTasks is given True here; in the other phases it is called without this
            ' argument.
            result = My.Component.InitComplete.FinalTasks(True)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As System.Exception

            Dim appEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU7x8410_InitComplete_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw appEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Checks that the learner's window is in the expected state before grading: explorer present,
    ''' mail explorer active, exercise folder existing and selected, JALRALOR view current and the
    ''' four sample messages in place.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Dim enifolder As MAPIFolder = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")


        Try

            'On teste si la scritpvaild4.vbs ne s'est pas arrété avant la fin

            Dim result = My.Component.PreTest.CommonTasks()
            ' An early return here, like the ones below, leaves without FinTrace.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            'On teste si l'explorer a bien été lancé

            result = My.Component.PreTest.hasExplorer()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' All following checks read ActiveExplorer after this call.
            My.Component.ApplicationManager.Activate(False)

            'On teste si l'explorer actif est sur le dossier courrier entrant ( de la boite de l'apprenant )
            result = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer(), OlItemType.olMailItem)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' The folder is looked up again instead of reusing the one from Init; FolderExists
            ' below handles the case where it can no longer be found.
            enifolder = jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)

            'On teste si le dossier sur lequel est positionné l'explorer actif existe
            result = My.Component.PreTest.FolderExists(enifolder)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            'On test si le dossier sur lequel est positionné l'explorer actif est celui que l'on cherche ( le dossier de l'exercice )
            result = My.Component.PreTest.isFolderActive(enifolder)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            'On teste si la vue est celle souhaitée par l'exercice
            result = My.Component.PreTest.isCurrentViewActive("JALRALOR", OlViewType.olTableView, enifolder)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' Receives all four stored EntryIDs, so it depends on createJalralorItems410 having
            ' run on this same instance during Init.
            result = My.Component.PreTest.is410Correctelements(idMail1, idMail2, idMailSent1, idMailSent2, enifolder)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If


            ' Refreshed just before grading so Test and HtmlQuery follow the command's
            ' availability now, not the value recorded in InitComplete.
            CType(pioResources, ResourceManager).isConversationsEnabled = My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.GetEnabledMso("ShowInConversations")

            result = My.Component.PreTest.FinalTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As System.Exception

            Dim appEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " _
                & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU7x8410_PreTest_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw appEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Scores from the Ribbon state and returns Ok whatever the score: 0 with a specific message
    ''' for the first failing condition, otherwise 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The caller's Result is replaced by a fresh one before any check, so nothing left in the
        ' incoming object carries over.
        result = New Result
        Try
            ' Example: flag False gives score 0 with Html_Response_SRF_ConversationsNotEnabled and
            ' no command is queried; flag True with ShowInConversations pressed but
            ' AlwaysExpandConversations not pressed gives 0 with Html_Response_A; both pressed
            ' gives 100.
            If Not CType(pioResources, ResourceManager).isConversationsEnabled Then
                result.Score = 0
                ' This message is read through pioResources, while the other branches read through
                ' My.Component.Resources.AuResources.
                result.Message = pioResources.GetStringValue("Html_Response_SRF_ConversationsNotEnabled")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' GetPressedMso reports whether the ShowInConversations toggle is on in the active
            ' explorer.
            If Not My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.GetPressedMso("ShowInConversations") Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If Not My.Component.ApplicationManager.Application.ActiveExplorer.CommandBars.GetPressedMso("AlwaysExpandConversations") Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when both commands are pressed and conversations are available.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As System.Exception
            Dim appEx As New WindowsApplicationException( _
               "Une erreur est survenue durant la phase du test de la classe : " _
                & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU7x8410_Test_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw appEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes the exercise: shared tasks decide whether cleanup runs at all, then saved settings,
    ''' messages, views and registry values are restored before the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' The outcome of the shared tasks decides between full cleanup and the short path
            ' below.
            Dim result = My.Component.TestComplete.CommonTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' In this path, the sample messages, the JALRALOR view and the saved views are
                ' left as they are. Only registry values are restored, and not for Ignore.
                If result.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return result
            End If

            ' Cleanup order: user parameters, the four sample messages, the JALRALOR view of
            ' the exercise folder, the recorded views, registry values, then FinalTasks. A
            ' missing or unreadable EntryID is skipped by deleteComplete410Mails.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Suppresssion des courriers de base
            deleteComplete410Mails(idMail1)
            deleteComplete410Mails(idMail2)
            deleteComplete410Mails(idMailSent1)
            deleteComplete410Mails(idMailSent2)
            ' The JALRALOR view is deleted from the exercise folder, looked up again here, before
            ' restoreInitViews writes back the recorded views.
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox))

            'on restaure toutes les vues qu'on a modifié dans l'AU mais celles de l'exercice
            restoreInitViews()

            ' Registry values are restored after the views, just before FinalTasks.
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            ' FinalTasks receives the typed Paths here; a non-Ok result returns without FinTrace.
            result = My.Component.TestComplete.FinalTasks(Paths)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As System.Exception
            Dim appEx As New WindowsApplicationException( _
               "Une erreur est survenue durant la phase du testcomplete de la classe : " _
                & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU7x8410_TestComplete_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw appEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Snapshots the Inbox and its direct subfolders only, one row each holding folder name,
    ''' current view name and current view XML; deeper subfolders are not recorded.
    ''' </summary>
    Private Function getListViews() As List(Of String())

        Dim olMapiFolder As Microsoft.Office.Interop.Outlook.MAPIFolder
        olMapiFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)

        Dim returnList As New List(Of String())

        ' Example: an Inbox with subfolders A and B yields three rows, Inbox first, then A and B
        ' in the order Folders enumerates them. The exercise folder made in Init is a direct
        ' subfolder by then, so it is recorded too, with its view as it was before JALRALOR was
        ' applied.
        returnList.Add(New String() {olMapiFolder.Name, olMapiFolder.CurrentView.Name, olMapiFolder.CurrentView.XML})

        For Each folder As Microsoft.Office.Interop.Outlook.MAPIFolder In olMapiFolder.Folders
            returnList.Add(New String() {folder.Name, folder.CurrentView.Name, folder.CurrentView.XML})
        Next

        Return returnList

    End Function

    ''' <summary>
    ''' Restores rows in the order getListViews recorded them; any failure for a single row is
    ''' swallowed inside restoreView, so later rows are still tried.
    ''' </summary>
    Private Sub restoreInitViews()

        For Each row In initListView
            restoreView(row)
        Next

    End Sub

    ''' <summary>
    ''' Writes one recorded view back: the folder is matched by name against the Inbox, then against
    ''' its direct subfolders, and the view is found by its recorded name, given the saved XML,
    ''' saved and applied.
    ''' </summary>
    Private Sub restoreView(ByVal paramView As String())
        Dim parentFolder As MAPIFolder
        parentFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)

        Try

            Dim folderName As String = paramView(0)
            Dim viewName As String = paramView(1)
            Dim xml As String = paramView(2)

            ' Folders are matched only by display name, so a subfolder whose name equals the
            ' Inbox's would be treated as the Inbox.
            If folderName = parentFolder.Name Then

                If Not parentFolder.Views.Item(viewName) Is Nothing Then
                    parentFolder.Views.Item(viewName).XML = xml
                    parentFolder.Views.Item(viewName).Save()
                    parentFolder.Views.Item(viewName).Apply()
                End If


            Else

                For Each folder As Microsoft.Office.Interop.Outlook.MAPIFolder In parentFolder.Folders
                    ' Only the first subfolder with a matching name is considered; the loop exits
                    ' there even when that folder has no view of the recorded name.
                    If folderName = folder.Name Then
                        If Not folder.Views.Item(viewName) Is Nothing Then
                            folder.Views.Item(viewName).XML = xml
                            folder.Views.Item(viewName).Save()
                            folder.Views.Item(viewName).Apply()
                            Exit For
                        End If
                        Exit For
                    End If
                Next
            End If

        Catch ex As System.Exception
            ' Le dossier n'existant plus, on ne s'en occupe pas

        End Try

    End Sub


    ''' <summary>
    ''' Opens 410-1.msg to 410-4.msg from SourceFilePath through the shell, so the .msg
    ''' association must open them in this Outlook instance. Files 1-2 are moved to
    ''' jalralorFolder and files 3-4 to Sent Items. Each moved copy is marked read and saved.
    ''' </summary>
    Public Sub createJalralorItems410(ByVal jalralorFolder As MAPIFolder, ByVal paths As Component.Paths)

        ' Traced under the name JalralorFolderManager.createJalralorItems, even though the method
        ' sits in this class.
        Tools.TraceHelp.DebutTrace("JalralorFolderManager", "createJalralorItems")

        Dim myItemMoved As Microsoft.Office.Interop.Outlook.MailItem

        Try

            ' Messages are handled one after another; if message 3 fails, messages 1 and 2 are
            ' already moved and idMail1 and idMail2 are already set. Example: i = 3 opens
            ' "410-3.msg" in SourceFilePath and moves it to Sent Items.
            For i = 1 To 4

                'Ouverture du fichier .msg
                Dim myProcess As New System.Diagnostics.ProcessStartInfo With { _
                    .FileName = System.IO.Path.Combine(paths.SourceFilePath, "410-" & i.ToString & ".msg"), _
                    .WindowStyle = ProcessWindowStyle.Normal}

                ' Starts the file through its shell association, so the message appears in an
                ' inspector rather than being read through the Outlook object model.
                System.Diagnostics.Process.Start(myProcess)

                ' on attend que la fenetre inspecteur outlook est ouverte et que l'on tombe sur le mail ouvert pour l'apprentissage
                ' On attend max  3 secondes
                Dim myMailitem As Microsoft.Office.Interop.Outlook.MailItem
                ' Set only when an active inspector shows a MailItem whose subject contains the
                ' Subject resource, compared after lowering both sides.
                Dim found As Boolean = False
                ' Polls up to 30 times, 100 ms apart, which is about 3 s. A check that throws
                ' still waits before the next attempt.
                For cpt = 1 To 30
                    Try
                        ' The match is on the subject alone, so any open mail whose subject
                        ' contains the same text would also be accepted.
                        If My.Component.ApplicationManager.Application.ActiveInspector IsNot Nothing AndAlso (TypeOf (My.Component.ApplicationManager.Application.ActiveInspector.CurrentItem) Is Microsoft.Office.Interop.Outlook.MailItem AndAlso CType(My.Component.ApplicationManager.Application.ActiveInspector.CurrentItem, Microsoft.Office.Interop.Outlook.MailItem).Subject.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("Subject").ToLower)) Then
                            found = True
                            Exit For
                        Else
                            System.Threading.Thread.Sleep(100)
                        End If
                    Catch ex As System.Exception
                        System.Threading.Thread.Sleep(100)
                    End Try
                Next

                ' The active inspector is used only if the subject matched; a wait that ran out throws,
                ' and the error is rethrown as a WindowsApplicationException.
                If Not found Then
                    Throw New Exception("Le message 410-" & i.ToString & " n'a pas été ouvert dans le délai imparti")
                End If
                ' The message is taken from the inspector that matched; it has not been moved yet.
                myMailitem = CType(My.Component.ApplicationManager.Application.ActiveInspector.CurrentItem, Microsoft.Office.Interop.Outlook.MailItem)

                ' Deplacement du fichier .msg ouvert dans le dossier de travail
                If i <= 2 Then
                    ' Move returns the item in its new folder, and the EntryID is read from that
                    ' returned item rather than from the opened one.
                    myItemMoved = myMailitem.Move(jalralorFolder)
                    If i = 1 Then
                        idMail1 = myItemMoved.EntryID
                    End If
                    If i = 2 Then
                        idMail2 = myItemMoved.EntryID
                    End If
                Else
                    ' Messages 3 and 4 go to the default Sent Items folder, not to the exercise
                    ' folder.
                    myItemMoved = myMailitem.Move(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderSentMail))
                    If i = 3 Then
                        idMailSent1 = myItemMoved.EntryID
                    End If
                    If i = 4 Then
                        idMailSent2 = myItemMoved.EntryID
                    End If
                End If

                ' The read flag is changed on the moved copy, and Save writes it to the store.
                myItemMoved.UnRead = False
                myItemMoved.Save()

                ' Fermeture de la fenetre d'inspection
                myMailitem.GetInspector.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)

            Next

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' Wrapped and traced the same way as the lifecycle phases, but without an error number
            ' on the new exception.
            Tools.TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItems")
            Throw
        Catch ex As System.Exception
            Dim appEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createJalralorItems pour la création des éléments dans le dossier JALRALOR exercice", ex)
            Trace.TraceError("Error : " & appEx.ToString)
            Tools.TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItems")
            Throw appEx
        End Try

        Tools.TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItems")

    End Sub

    ''' <summary>
    ''' Deletes one sample message by EntryID through deleteCompleteItem; TestComplete calls it once
    ''' per stored ID.
    ''' </summary>
    Private Sub deleteComplete410Mails(ByVal id As String)
        Dim myitem As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        Try
            ' A failed lookup and an item that cannot be cast to MailItem both end up as Nothing
            ' here, so neither stops TestComplete.
            myitem = CType(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetItemFromID(id), Microsoft.Office.Interop.Outlook.MailItem)
        Catch ex As System.Exception
            myitem = Nothing
        End Try

        If Not myitem Is Nothing Then
            ' Each deletion gets its own tag, built from "JALRALORDelConv" and the EntryID.
            jalralorManager.deleteCompleteItem(myitem, "JALRALORDelConv" & id)
        End If

    End Sub

    ''' <summary>
    ''' Replaces pioResources with the nested ResourceManager keyed by this class's short name; the
    ''' CType casts in InitComplete, PreTest and Test would fail if another type were stored there.
    ''' </summary>
    Public Overrides Sub SetResource(ByVal resourceAssembly As System.Reflection.Assembly)
        pioResources = New ResourceManager(Me.GetType.Name, resourceAssembly)
    End Sub
End Class
