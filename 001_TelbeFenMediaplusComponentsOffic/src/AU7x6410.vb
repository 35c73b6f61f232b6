' Runs one Outlook exercise through the plug-in's lifecycle phases, each overridden here with the
' same pattern: trace entry, shared tasks from My.Component, exercise-specific steps, then the
' base method on success. Init opens four .msg files and moves them into the JALRALOR folder or
' Sent Items, keeping their entry IDs in fields. PreTest checks those four items by these IDs, and
' TestComplete deletes them. InitComplete saves the view of the inbox and of each direct subfolder
' in initListView, then rewrites the current view to turn conversations off. Test scores whether
' the user has turned conversations back on and set them to always expand. TestComplete undoes the
' setup. The phases must run in order, because later phases read fields that earlier ones fill.
Imports System.IO
Imports System.Xml
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook


''' <summary>
''' State is shared across phases through the private fields, so an instance must live from PreInit
''' to TestComplete. In each phase, a WindowsApplicationException is rethrown unchanged. Any other
''' exception is wrapped with that phase's number from enuExceptionNumber.
''' </summary>
Friend Class AU7x6410
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' Regroupe tous les numéros d'erreurs générés par cette classe
    ''' </summary>
    Friend Enum enuExceptionNumber
        '            cmpOutlook_NNNN_MMMM
        '     cmp :      composant dans lequel est définie l'exception
        '    Outlook :   composant dans lequel est définie l'exception
        '              NNNN :      numéro de l'unité assignée
        '                           MMMM :      numéro incrémenté de l'erreur

        'Une erreur dans la phase de pré-initialisation de la classe
        AU7x6410_PreInit_Error = 42506757

        'Une erreur dans la phase d'initialisation de la classe
        AU7x6410_Init_Error = 42506758

        'Une erreur dans la phase de post-initialisation de la classe
        AU7x6410_InitComplete_Error = 42506759

        'Une erreur dans la phase de pré-test de la classe
        AU7x6410_PreTest_Error = 42506760

        'Une erreur dans la phase de test de la classe
        AU7x6410_Test_Error = 42506761

        'Une erreur dans la phase de post-test de la classe
        AU7x6410_TestComplete_Error = 42506762

    End Enum

#End Region

#Region "Attributes"

    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser, and read back in TestComplete by
    ''' RestoreRegistryValues and RestoreParamUser.
    ''' </summary>
    Private userParameters As New UserParameters
    Private jalralorManager As New JalralorFolderManager
    Private common As New Tools.Common
    Private dialogBox As New DialogBox
    ''' <summary>
    ''' Each entry is {folder name, view name, view XML}, captured by getListViews in InitComplete.
    ''' restoreInitViews reads it in TestComplete, so InitComplete must have run first.
    ''' </summary>
    Private initListView As List(Of String())
    ''' <summary>
    ''' The four entry IDs are set by createJalralorItems410: files 3 and 4 go to Sent Items
    ''' (idMailSent1 and idMailSent2), and files 1 and 2 go to the JALRALOR folder (idMail1 and
    ''' idMail2). PreTest and TestComplete read all four.
    ''' </summary>
    Private idMailSent1 As String
    Private idMailSent2 As String
    Private idMail1 As String
    Private idMail2 As String

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Forwards both get and set to MyBase.Paths, so Init and TestComplete work on the same Paths
    ''' object the base class holds.
    ''' </summary>
    Protected Overloads Property Paths As Paths
        Get
            Return MyBase.Paths
        End Get

        Set(ByVal value As Paths)
            MyBase.Paths = value
        End Set
    End Property

    ''' <summary>
    ''' SetResource installs this subclass as pioResources, so the casts to ResourceManager in
    ''' InitComplete, PreTest and Test rely on SetResource having run first.
    ''' </summary>
    Public Class ResourceManager
        Inherits V1.AssignedUnit.ResourceManager

        ''' <summary>
        ''' Starts True, so HtmlQuery returns the normal query until InitComplete or PreTest reads
        ''' the real state of the ShowInConversations command.
        ''' </summary>
        Private _isConversationsEnabled As Boolean = True

        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

        ''' <summary>
        ''' Chooses between two resource strings: "Html_Query_ConversationsNotEnabled" when the
        ''' conversation command is disabled, otherwise "Html_Query".
        ''' </summary>
        Public Overrides ReadOnly Property HtmlQuery As String
            Get
                If isConversationsEnabled = False Then Return GetStringValue("Html_Query_ConversationsNotEnabled")
                Return GetStringValue("Html_Query")
            End Get
        End Property

        Public Property isConversationsEnabled As Boolean
            Get
                Return _isConversationsEnabled
            End Get

            Set(ByVal value As Boolean)
                _isConversationsEnabled = value
            End Set
        End Property
    End Class

#End Region

    ''' <summary>
    ''' Each check runs in turn, and the first result that is not Ok is returned at once, so later
    ''' steps such as saving user parameters or opening the explorer do not run.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        'Entrée dans la fonction
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            '******************************
            'Gestion des tâches communes redéfinies ou non
            '******************************
            ' initAU must to be call first
            Dim res As ReadyState = My.Component.PreInit.initAU(Resources)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then Return res

            res = My.Component.PreInit.IsValidApplication
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then Return res

            res = My.Component.PreInit.IsDialogBoxClosed
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then Return res

            ' This registry snapshot is put back in TestComplete. It is also put back on an early
            ' exit there, unless that exit asks for a dialog and manual action.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            res = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then Return res

            res = My.Component.PreInit.isCorrectAccount()
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then Return res

            ' Paired with RestoreParamUser in TestComplete.
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Opens the inbox in a maximized explorer; Init later switches that explorer to the
            ' exercise folder.
            common.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)

            '******************************
            'Gestion des tâches communes
            '******************************
            res = My.Component.PreInit.FinalTasks
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return res
            End If


        Catch ex As WindowsApplicationException
            'Sortie prématurée avec erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' A WindowsApplicationException is rethrown as is, so its own error number reaches the
            ' caller.
            Throw


        Catch ex As Exception
            'Sortie prématurée avec erreur
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU7x6410_PreInit_Error
            Trace.TraceError("Error : " & err.ToString())

            'Sortie de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw err
        End Try

        'Sortie de la fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit result is returned only when every check above returned Ok.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Builds the exercise data: creates the JALRALOR folder under the inbox, fills it, and shows
    ''' it in the explorer. Any failure becomes an exception carrying AU7x6410_Init_Error.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim jalralorFolder As MAPIFolder = Nothing

        'Entrée dans la fonction
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim de As Client.Plugin.Base.Component.FileInfos
        Dim fi As Client.Plugin.Base.Component.FolderInfos

        Try
            '******************************
            'Gestion des tâches communes
            '******************************
            Dim res As ReadyState = My.Component.Init.CommonTasks()
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return res
            End If

            fi = New Client.Plugin.Base.Component.FolderInfos
            fi.SourceFolder = Paths.SourceFilePath
            fi.DestinationFolder = Paths.Workingfolder

            ' createJalralorItems410 must run here because it sets the four entry ID fields that
            ' PreTest and TestComplete use.
            jalralorFolder = jalralorManager.createJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)
            createJalralorItems410(jalralorFolder, Paths)
            ' Showing the folder makes it the explorer's current folder, which is the folder
            ' InitComplete then works on.
            common.displayFolder(jalralorFolder)

            My.Component.Init.FinalTasks()


        Catch ex As WindowsApplicationException
            'Sortie prématurée avec erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw


        Catch ex As Exception
            'Sortie prématurée avec erreur
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU7x6410_Init_Error
            Trace.TraceError("Error : " & err.ToString())

            'Sortie de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw err
        Finally
            fi = Nothing
            de = Nothing
        End Try

        'Sortie de la fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' The order of the steps matters: the views are saved first, then the JALRALOR view is
    ''' applied, then conversations are turned off in that view.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        'Entrée dans la fonction
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            '******************************
            'Gestion des tâches communes
            '******************************
            Dim res As ReadyState = My.Component.InitComplete.CommonTasks()
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return res
            End If

            ' Init de la configuration de la vue
            initListView = getListViews()

            ' Configuration de la vue
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, JalralorFolderManager.viewType.messageView, JalralorFolderManager.sort.byReceivedDate, True)

            ' Records whether the ShowInConversations command is enabled at all. When it is False,
            ' Test gives score 0 with a dedicated message, and HtmlQuery switches to its
            ' alternative text.
            CType(pioResources, ResourceManager).isConversationsEnabled = My.Component.ApplicationManager.Application.ActiveExplorer().CommandBars.GetEnabledMso("ShowInConversations")

            ' Désactivation des conversations
            disableConversations()




            '******************************
            'Gestion des tâches de post-activation
            '******************************
            res = My.Component.InitComplete.FinalTasks()
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return res
            End If

        Catch ex As WindowsApplicationException
            'Sortie prématurée avec erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw


        Catch ex As Exception
            'Sortie prématurée avec erreur
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU7x6410_InitComplete_Error
            Trace.TraceError("Error : " & err.ToString())

            'Sortie de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw err
        End Try

        'Sortie de la fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks in order that an explorer exists, that it shows mail, that the JALRALOR folder exists
    ''' and is active with its table view, and that the four created items are in place. The first
    ''' check that fails returns its result.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim jalralorFolder As MAPIFolder = Nothing
        'Entrée dans la fonction
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            '******************************
            'Gestion des tâches communes
            '******************************
            Dim res As ReadyState = My.Component.PreTest.CommonTasks()
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then Return res
            res = My.Component.PreTest.hasExplorer
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then Return res

            ' Activate is called with False before the explorer is checked.
            My.Component.ApplicationManager.Activate(False)

            res = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer, OlItemType.olMailItem)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then Return res

            jalralorFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)

            res = My.Component.PreTest.FolderExists(jalralorFolder)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then Return res

            res = My.Component.PreTest.isFolderActive(jalralorFolder)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then Return res

            ' PreTest requires the exercise folder to be active with the JALRALOR table view.
            res = My.Component.PreTest.isCurrentViewActive("JALRALOR", OlViewType.olTableView, jalralorFolder)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then Return res

            ' The four entry IDs stored by createJalralorItems410 are passed to the element
            ' check.
            res = My.Component.PreTest.is410Correctelements(idMail1, idMail2, idMailSent1, idMailSent2, jalralorFolder)
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then Return res

            ' Reads the enabled state again because it may differ from the one seen in
            ' InitComplete; Test relies on the value stored here.
            CType(pioResources, ResourceManager).isConversationsEnabled = My.Component.ApplicationManager.Application.ActiveExplorer().CommandBars.GetEnabledMso("ShowInConversations")

            res = My.Component.PreTest.FinalTasks()
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Sortie de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

        Catch ex As WindowsApplicationException

            'Sortie prématurée avec erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw


        Catch ex As Exception
            'Sortie prématurée avec erreur
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU7x6410_PreTest_Error
            Trace.TraceError("Error : " & err.ToString())

            'Sortie de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw err

        End Try

        'Sortie de la fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' result is always replaced by a new Result. The method returns Ok whenever no exception
    ''' occurs, so the outcome is carried only by result.Score and result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        'Entrée dans la fonction
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Result
        Try

            ' The three checks run in order, and the first one that fails sets score 0 and
            ' returns. For example, with the command enabled and ShowInConversations pressed but
            ' AlwaysExpandConversations not pressed, the score is 0 with Html_Response_B.
            If (CType(pioResources, ResourceManager)).isConversationsEnabled = False Then
                result.Score = 0
                result.Message = pioResources.GetStringValue("Html_Response_A_ConversationsNotEnabled")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If My.Component.ApplicationManager.Application.ActiveExplorer().CommandBars.GetPressedMso("ShowInConversations") = False Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If My.Component.ApplicationManager.Application.ActiveExplorer().CommandBars.GetPressedMso("AlwaysExpandConversations") = False Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' Only reached when both ribbon toggles are pressed; this is the single path that
            ' gives 100.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            'Sortie prématurée avec erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw
        Catch ex As Exception
            'Sortie prématurée avec erreur
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU7x6410_Test_Error
            Trace.TraceError("Error : " & err.ToString())

            'Sortie de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw err
        End Try

        'Sortie de la fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes the setup in this order: user parameters, the four mails, the JALRALOR view, the
    ''' saved folder views, registry values, then the shared final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        'Entrée dans la fonction
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            '******************************
            'Gestion des tâches communes
            '******************************
            Dim res As ReadyState = My.Component.TestComplete.CommonTasks()
            If res.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' On an early exit, registry values are restored except when the result asks to
                ' show a dialog and wait for manual action; in that case they are left as they
                ' are.
                If res.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If

                Return res
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Each call skips an ID whose item can no longer be found, so mails the user already
            ' removed do not stop the cleanup.
            deleteComplete410Mails(idMail1)
            deleteComplete410Mails(idMail2)
            deleteComplete410Mails(idMailSent1)
            deleteComplete410Mails(idMailSent2)

            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox))

            ' Writes back the views saved in InitComplete. It depends on initListView having been
            ' filled there.
            restoreInitViews()

            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            'Gestion des tâches communes de post-test
            My.Component.TestComplete.FinalTasks(Paths)

        Catch ex As WindowsApplicationException
            'Sortie prématurée avec erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw


        Catch ex As Exception
            'Sortie prématurée avec erreur
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU7x6410_TestComplete_Error

            Trace.TraceError("Error : " & err.ToString())

            'Sortie de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw err
        End Try

        'Sortie de la fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Rewrites the XML of the active folder's current view: conversation settings in arrangement
    ''' are forced off, any groupby is dropped, and the sort becomes received date descending. The
    ''' view must be a TableView, or the cast fails.
    ''' </summary>
    Private Sub disableConversations()
        Dim myView As TableView = CType(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder.CurrentView, TableView)
        Dim myOrderByDateReceivedDescNode, myorderNode, myHeaderNode, myNode, myOrderByDateReceivedSortDescNode As XmlNode
        Dim myDoc As New XmlDocument
        myDoc.LoadXml(myView.XML)
        Dim myOrderByDateReceivedTypeNode As XmlNode

        ' When no arrangement element exists, none of the conversation settings are touched, and
        ' only the grouping and sorting below change.
        If Not myDoc.DocumentElement.SelectSingleNode("arrangement") Is Nothing Then
            Dim arrangementNode As XmlNode
            arrangementNode = myDoc.DocumentElement.SelectSingleNode("arrangement")

            If arrangementNode.SelectSingleNode("alwaysexpandconversations") Is Nothing Then
                Dim newNode As XmlNode
                newNode = arrangementNode.AppendChild(myDoc.CreateElement("alwaysexpandconversations"))
                newNode.AppendChild(myDoc.CreateTextNode("0"))
            Else
                ' Assumes an existing alwaysexpandconversations element already has a text child.
                ' When the element is absent, it is created with the text "0".
                arrangementNode.SelectSingleNode("alwaysexpandconversations").FirstChild.Value = "0"
            End If

            If Not arrangementNode.SelectSingleNode("upgradetoconv") Is Nothing Then
                arrangementNode.RemoveChild(arrangementNode.SelectSingleNode("upgradetoconv"))
            End If

            If Not arrangementNode.SelectSingleNode("collapseclient") Is Nothing Then
                If Not arrangementNode.SelectSingleNode("collapseclient").ChildNodes.Count = 0 Then
                    ' collapseclient always ends up with the text "01000000": its existing text is
                    ' replaced, text is added when the element is empty, or the element is
                    ' created.
                    arrangementNode.SelectSingleNode("collapseclient").FirstChild.Value = "01000000"
                Else
                    arrangementNode.SelectSingleNode("collapseclient").AppendChild(myDoc.CreateTextNode("01000000"))
                End If

            Else
                Dim newNode As XmlNode
                newNode = arrangementNode.AppendChild(myDoc.CreateElement("collapseclient"))
                newNode.AppendChild(myDoc.CreateTextNode("01000000"))
            End If

            ' collapseconv ends up present, and its first child is removed if it has any.
            If Not arrangementNode.SelectSingleNode("collapseconv") Is Nothing Then
                If arrangementNode.SelectSingleNode("collapseconv").ChildNodes.Count > 0 Then
                    arrangementNode.SelectSingleNode("collapseconv").RemoveChild(arrangementNode.SelectSingleNode("collapseconv").FirstChild)
                End If
            Else
                arrangementNode.AppendChild(myDoc.CreateElement("collapseconv"))
            End If

        End If

        ' SelectSingleNode returns only the first match, so only one groupby and one orderby are
        ' removed.
        If Not myDoc.DocumentElement.SelectSingleNode("groupby") Is Nothing Then
            myDoc.DocumentElement.RemoveChild(myDoc.DocumentElement.SelectSingleNode("groupby"))
        End If

        If Not myDoc.DocumentElement.SelectSingleNode("orderby") Is Nothing Then
            myDoc.DocumentElement.RemoveChild(myDoc.DocumentElement.SelectSingleNode("orderby"))
        End If

        ' Builds one order entry sorted on urn:schemas:httpmail:datereceived, typed datetime,
        ' descending. Its heading text comes from the resource "var_fieldName".
        myOrderByDateReceivedDescNode = myDoc.DocumentElement.AppendChild(myDoc.CreateElement("orderby"))
        myorderNode = myOrderByDateReceivedDescNode.AppendChild(myDoc.CreateElement("order"))
        myHeaderNode = myorderNode.AppendChild(myDoc.CreateElement("heading"))
        myHeaderNode.AppendChild(myDoc.CreateTextNode(My.Component.Resources.AuResources.GetStringValue("var_fieldName")))
        myNode = myorderNode.AppendChild(myDoc.CreateElement("prop"))
        myNode.AppendChild(myDoc.CreateTextNode("urn:schemas:httpmail:datereceived"))
        myOrderByDateReceivedTypeNode = myorderNode.AppendChild(myDoc.CreateElement("type"))
        myOrderByDateReceivedTypeNode.AppendChild(myDoc.CreateTextNode("datetime"))
        myOrderByDateReceivedSortDescNode = myorderNode.AppendChild(myDoc.CreateElement("sort"))
        myOrderByDateReceivedSortDescNode.AppendChild(myDoc.CreateTextNode("desc"))

        ' Setting XML alone is not enough: Save keeps the change in the view, and Apply shows it
        ' in the explorer.
        myView.XML = myDoc.OuterXml
        myView.Save()
        myView.Apply()
    End Sub

    ''' <summary>
    ''' Returns the inbox first, followed by one entry per direct subfolder; deeper folders are not
    ''' included. For example, an inbox with two subfolders gives three entries, each holding {name,
    ''' current view name, current view XML}.
    ''' </summary>
    Private Function getListViews() As List(Of String())
        Dim defaultFolder As MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox)
        Dim folder As MAPIFolder
        Dim listview As List(Of String())

        listview = New List(Of String())

        listview.Add({defaultFolder.Name, defaultFolder.CurrentView.Name, defaultFolder.CurrentView.XML})

        For Each folder In defaultFolder.Folders
            listview.Add({folder.Name, folder.CurrentView.Name, folder.CurrentView.XML})
        Next

        Return listview
    End Function

    Private Sub restoreInitViews()
        For Each tabstring As String() In initListView
            restoreView(tabstring)
        Next
    End Sub

    ''' <summary>
    ''' Finds the target folder by name, checking the inbox first and then its direct subfolders,
    ''' and the first match wins. Any exception is swallowed, so one view that cannot be restored
    ''' does not stop restoreInitViews from handling the rest.
    ''' </summary>
    Private Sub restoreView(ByVal paramView As String())
        Dim folderOfInterest As MAPIFolder
        Dim folderName, viewName As String


        folderOfInterest = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox)

        Try
            ' Element order follows getListViews: 0 is the folder name, 1 is the view name, 2 is
            ' the view XML.
            folderName = paramView(0)
            viewName = paramView(1)
            Dim xml As String = paramView(2)

            If folderName = folderOfInterest.Name Then
                'on est dans le bon dossier. on fait le changement. on s'arrete ensuite

                If folderOfInterest.Views.Item(viewName) Is Nothing Then

                    ' la vue n'existait pas, mais les autres vues sont à jour.
                    Return
                End If

                ' The saved XML is written back, then saved and applied, as in
                ' disableConversations.
                folderOfInterest.Views.Item(viewName).XML = xml
                folderOfInterest.Views.Item(viewName).Save()
                folderOfInterest.Views.Item(viewName).Apply()
                Return
            End If

            ' sinon on cherche le dossier et on on change la vue
            For Each folder As MAPIFolder In folderOfInterest.Folders
                If folderName = folder.Name Then
                    'on est dans le bon dossier. on fait le changement. on s'arrete ensuite

                    If folder.Views.Item(viewName) Is Nothing Then
                        ' la vue n'existait pas, mais les autres vues sont à jour.
                        Exit For
                    End If

                    folder.Views.Item(viewName).XML = xml
                    folder.Views.Item(viewName).Save()
                    folder.Views.Item(viewName).Apply()
                    Exit For
                End If
            Next

        Catch ex As Exception

        End Try

    End Sub

#Region "Methods"

    ''' <summary>
    ''' For i from 1 to 4, opens 410-i.msg from the source folder through the shell and waits for
    ''' Outlook to show it. It then moves the item and stores the moved item's entry ID. For
    ''' example, i = 3 opens 410-3.msg, moves it to Sent Items, and sets idMailSent1.
    ''' </summary>
    Public Sub createJalralorItems410(ByVal jalralorFolder As MAPIFolder, ByVal paths As Paths)
        Dim idSaveMessage As String = ""
        ' Trace entries for this method use the label JalralorFolderManager.createJalralorItems
        ' rather than this class's name.
        TraceHelp.DebutTrace("JalralorFolderManager", "createJalralorItems")
        Try
            Dim mail As MailItem

            Dim mailModel As MailItem
            For i As Integer = 1 To 4
                Dim startInfo As New ProcessStartInfo
                Dim found As Boolean = False

                startInfo.FileName = Path.Combine(paths.SourceFilePath, "410-" & i.ToString & ".msg")
                startInfo.WindowStyle = ProcessWindowStyle.Normal
                ' The file is opened by its file association, not through the Outlook object
                ' model, so the item only becomes reachable once an inspector shows it.
                Process.Start(startInfo)

                ' Waits for an inspector showing a mail whose subject contains the resource
                ' "Subject", compared without case. The limit is 30 tries of 100 ms, about 3
                ' s. An exception during a try is ignored, and that try still waits.
                For j As Integer = 1 To 30
                    Try
                        If Not My.Component.ApplicationManager.Application.ActiveInspector Is Nothing Then
                            If TypeOf (My.Component.ApplicationManager.Application.ActiveInspector.CurrentItem) Is MailItem Then

                                If CType(My.Component.ApplicationManager.Application.ActiveInspector.CurrentItem, MailItem).Subject.ToLower.Contains(My.Component.Resources.AuResources.GetStringValue("Subject").ToLower) Then
                                    found = True
                                    Exit For
                                End If
                            End If

                        End If

                        System.Threading.Thread.Sleep(100)

                    Catch ex As Exception
                        System.Threading.Thread.Sleep(100)
                    End Try

                Next

                ' After the wait, the active inspector is used only if the subject matched.
                If Not found Then
                    ' This plain exception is caught below and wrapped in a
                    ' WindowsApplicationException, so Init receives it with that type.
                    Throw New Exception("Le message 410-" & i.ToString & " n'a pas été ouvert dans le délai imparti")
                End If
                ' The item is taken from whatever inspector is active after the wait; the match
                ' above is only on the subject containing the resource text.
                mailModel = CType(My.Component.ApplicationManager.Application.ActiveInspector().CurrentItem, MailItem)

                If i <= 2 Then
                    ' The ID is read from the item that Move returns, which is the copy now in the
                    ' destination folder.
                    mail = mailModel.Move(jalralorFolder)

                    If i = 1 Then
                        idMail1 = mail.EntryID
                    End If

                    If i = 2 Then
                        idMail2 = mail.EntryID
                    End If

                Else
                    mail = mailModel.Move(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderSentMail))

                    If i = 3 Then
                        idMailSent1 = mail.EntryID
                    End If

                    If i = 4 Then
                        idMailSent2 = mail.EntryID
                    End If
                End If


                ' Each moved mail is marked read and saved, so every one of the four starts read.
                mail.UnRead = False
                mail.Save()

                ' Closes the inspector opened for the file and discards it, so no unsaved copy is
                ' left open before the next file.
                mailModel.GetInspector.Close(OlInspectorClose.olDiscard)
            Next

        Catch ex As WindowsApplicationException
            'Sortie prématurée avec erreur
            TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItems")

            'Erreur d'accès à l'objet
            Throw

        Catch ex As Exception
            'Fichier non accessible
            'Génération d'une exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction JalralorFolderManager.createJalralorItems pour la création des éléments dans le dossier JALRALOR exercice", ex)
            Trace.TraceError("Error : " & err.ToString())

            'Sortie de la fonction
            TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItems")
            Throw err
        End Try

        'Sortie de la fonction
        TraceHelp.FinTrace("JalralorFolderManager", "createJalralorItems")
    End Sub

    ''' <summary>
    ''' Any failure to resolve the ID, including an ID that was never set, leaves mail as Nothing,
    ''' and the item is silently skipped. Otherwise the item goes to deleteCompleteItem with a key
    ''' made of "JALRALORDelConv" followed by the ID.
    ''' </summary>
    Private Sub deleteComplete410Mails(ByVal id As String)
        Dim mail As MailItem = Nothing
        Try
            mail = CType(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetItemFromID(id), MailItem)
        Catch ex As Exception
            mail = Nothing
        End Try

        If Not mail Is Nothing Then
            jalralorManager.deleteCompleteItem(mail, "JALRALORDelConv" & id)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Must run before the phases that cast pioResources to the nested ResourceManager. The type
    ''' name given is this class's short name.
    ''' </summary>
    Public Overrides Sub SetResource(ByVal resourceAssembly As System.Reflection.Assembly)
        pioResources = New ResourceManager(Me.GetType.Name, resourceAssembly)
    End Sub
End Class
