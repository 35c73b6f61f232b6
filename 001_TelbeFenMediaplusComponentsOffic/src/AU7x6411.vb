' Runs one Outlook contacts exercise through the plugin's phase methods, each returning a
' ReadyState. PreInit checks and prepares the environment and opens a maximized contacts explorer.
' Init builds the exercise folder with its three categories and items, and InitComplete puts a
' "JALRALOR" table view on it. PreTest checks that the learner's setup is still intact, Test
' scores by whether that view shows the Keywords (categories) column, and TestComplete clears the
' categories, deletes the view and restores saved settings. The userParameters state saved in
' PreInit is what TestComplete restores, and any unexpected exception is rethrown as a
' WindowsApplicationException carrying that phase's error number.
Imports Microsoft.VisualBasic
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Guid
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Imports System.Windows.Forms

Imports OutlookInterop = Microsoft.Office.Interop.Outlook

Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.My.Component

Friend Class AU7x6411
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' Error numbers given to wrapped exceptions, one per phase. Only the first and last are set
    ''' explicitly and the rest count up from the first, so Init is &amp;H2889A0C, InitComplete
    ''' &amp;H2889A0D, PreTest &amp;H2889A0E, Test &amp;H2889A0F and TestComplete &amp;H2889A10.
    ''' Reordering or inserting members shifts every implicit value after them.
    ''' </summary>
    Friend Enum enuExceptionNumber

#Region "PreInit"

        AU7x6411_PreInit_Error = &H2889A0B

#End Region

#Region "Init"

        AU7x6411_Init_Error

#End Region

#Region "InitComplete"

        AU7x6411_InitComplete_Error

#End Region

#Region "PreTest"

        AU7x6411_PreTest_Error

#End Region

#Region "Test"

        AU7x6411_Test_Error

#End Region

#Region "TestComplete"

        AU7x6411_TestComplete_Error

#End Region

#Region "hasFieldCategory"

        AU7x6411_hasFieldCategory_Error = &H2889A17

#End Region

    End Enum

#End Region

#Region "Fields"

    ''' <summary>
    ''' Shared across phases: PreInit saves registry and user settings into it, and TestComplete
    ''' restores them from the same instance, so it must not be replaced between those calls.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Creates, finds and views the exercise folder in every phase. Init creates the folder and
    ''' later phases look it up again rather than keeping a reference to it.
    ''' </summary>
    Private jalralorManager As New Tools.JalralorFolderManager
    Private common As New Tools.Common
    Private dialogBox As New Tools.DialogBox

#End Region

#Region "Implémentation de l'interface"

#Region "Accesseurs"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

#End Region

#Region "Propriétés"

    ''' <summary>
    ''' Reads and writes the base class's Paths, so a value set here or through MyBase is the same
    ''' value.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return MyBase.Paths
        End Get
        Set(ByVal Value As Component.Paths)
            MyBase.Paths = Value
        End Set
    End Property

#End Region

#Region "Méthodes de l'interface"

#Region "PreInit"

    ''' <summary>
    ''' Each check returns its non-Ok state at once and skips every later step. This includes the
    ''' registry and user-parameter saves, which only happen once the checks before them have
    ''' passed. MyBase.PreInit is reached only when every step returns Ok.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            ' Init la fonction parent
            Dim localReadyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If localReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return localReadyState
            End If

            localReadyState = My.Component.PreInit.IsValidApplication()
            If localReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return localReadyState
            End If

            localReadyState = My.Component.PreInit.IsDialogBoxClosed()
            If localReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return localReadyState
            End If

            ' Taken before CommonTasks, which runs against the application process. TestComplete
            ' restores these values through RestoreRegistryValues.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            localReadyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If localReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return localReadyState
            End If

            localReadyState = My.Component.PreInit.isCorrectAccount()
            If localReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return localReadyState
            End If

            ' Saved only after the account check passes. TestComplete restores it with
            ' RestoreParamUser.
            My.Component.PreInit.SaveParamUser(userParameters)

            ' on s'assure d'avoir un explorer en mode maximisation par défaut pour répondre à l'exercice
            common.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderContacts, OutlookInterop.OlWindowState.olMaximized)

            localReadyState = My.Component.PreInit.FinalTasks()
            If localReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return localReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any non-WindowsApplicationException is wrapped with the PreInit error number.
            ' WindowsApplicationExceptions from the helpers are rethrown unchanged, keeping their
            ' own numbers.
            Dim wrappedException As New WindowsApplicationException(
                    "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                    Me.GetType().ToString(), ex)
            wrappedException.ErrorNumber = enuExceptionNumber.AU7x6411_PreInit_Error
            Trace.TraceError("Error : " & wrappedException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw wrappedException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Builds the exercise environment in a fixed order: the folder, then the three categories,
    ''' then the items, then the folder is made visible. Only a non-Ok CommonTasks ends it early.
    ''' Failures after that surface as exceptions wrapped with the Init error number.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim jalralorExercizeFolder As OutlookInterop.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim folderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try

            Dim localReadyState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks()
            If localReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return localReadyState
            End If

            folderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.Workingfolder

            ' Created under the default Contacts folder. PreTest and TestComplete look the folder
            ' up again from the same root.
            jalralorExercizeFolder = jalralorManager.createJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderContacts)

            ' Counts down from 3 to 1 and adds only the categories whose lookup in the default
            ' store comes back as Nothing: 1 in red, 2 in green, 3 in blue. Categories that
            ' already exist keep their current colour. For example, if only category_name_2
            ' exists, category_name_3 is added in blue and then category_name_1 in red.
            For i As Integer = 3 To 1 Step -1
                If (ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.Categories(My.Component.Resources.AuResources.GetStringValue("category_name_" & i.ToString())) Is Nothing) Then
                    If (i = 1) Then
                        ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.Categories.Add(My.Component.Resources.AuResources.GetStringValue("category_name_" & i.ToString()), OutlookInterop.OlCategoryColor.olCategoryColorRed)
                    End If
                    If (i = 2) Then
                        ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.Categories.Add(My.Component.Resources.AuResources.GetStringValue("category_name_" & i.ToString()), OutlookInterop.OlCategoryColor.olCategoryColorGreen)
                    End If
                    If (i = 3) Then
                        ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.Categories.Add(My.Component.Resources.AuResources.GetStringValue("category_name_" & i.ToString()), OutlookInterop.OlCategoryColor.olCategoryColorBlue)
                    End If
                End If
            Next i

            ' Runs after the categories have been ensured and fills the new folder using the paths
            ' supplied to the component.
            jalralorManager.createJalralorItems(jalralorExercizeFolder, Paths)

            ' Makes the folder appear as an Outlook Address Book, then shows it in the explorer.
            ' InitComplete works on whichever folder the explorer has current.
            jalralorExercizeFolder.ShowAsOutlookAB = True
            common.displayFolder(jalralorExercizeFolder)

            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim wrappedException As New WindowsApplicationException(
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                    Me.GetType().ToString(), ex)
            wrappedException.ErrorNumber = enuExceptionNumber.AU7x6411_Init_Error
            Trace.TraceError("Error : " & wrappedException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw wrappedException
        Finally
            folderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Adds the "JALRALOR" view, sorted by category, to the folder that Init left current. It then
    ''' runs the save and reapply cycle on it, so the view exists and is applied before PreTest
    ''' checks it.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' Init la fonction parent
            Dim localReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If localReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return localReadyState
            End If

            ' Works on the explorer's current folder, which relies on Init having displayed
            ' the exercise folder. The view name "JALRALOR" must match the name checked in
            ' PreTest and updateCurrentView.
            jalralorManager.applyFolderView("JALRALOR", ApplicationManager.Application.ActiveExplorer().CurrentFolder, Tools.JalralorFolderManager.viewType.contactListView411, Tools.JalralorFolderManager.sort.byCategory, False)
            ' Applies the freshly created view through the same save, switch and restore cycle
            ' that hasFieldCategory uses before it reads the view.
            updateCurrentView()

            localReadyState = My.Component.InitComplete.FinalTasks()
            If localReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return localReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim wrappedException As New WindowsApplicationException(
                   "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                   Me.GetType().ToString(), ex)
            wrappedException.ErrorNumber = enuExceptionNumber.AU7x6411_InitComplete_Error
            Trace.TraceError("Error : " & wrappedException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw wrappedException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        ' Init la fonction parent
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Checks run in order, and the first failing one decides the returned state: common tasks, an
    ''' explorer existing, the explorer showing contacts, then the folder's existence, activity and
    ''' item count, then the active "JALRALOR" table view, the three categories and the eight tagged
    ''' contacts.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim jalralorExercizeFolder As OutlookInterop.MAPIFolder = Nothing
        Dim contactItem As OutlookInterop.ContactItem = Nothing
        Dim messageBoxContent As New MessageBoxContent

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            Dim localReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If localReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return localReadyState
            End If

            localReadyState = My.Component.PreTest.hasExplorer()
            If localReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return localReadyState
            End If

            ' Called once an explorer is known to exist and before its folder type is checked
            ' through ActiveExplorer.
            ApplicationManager.Activate(False)

            ' Test la présence d'un explorer de contacts
            localReadyState = My.Component.PreTest.hasCorrectExplorer(ApplicationManager.Application.ActiveExplorer, OutlookInterop.OlItemType.olContactItem)
            If localReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return localReadyState
            End If

            ' May come back as Nothing. FolderExists turns that case into a non-Ok state before
            ' any later check uses the folder.
            jalralorExercizeFolder = jalralorManager.getJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderContacts)

            localReadyState = My.Component.PreTest.FolderExists(jalralorExercizeFolder)
            If localReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return localReadyState
            End If

            localReadyState = My.Component.PreTest.isFolderActive(jalralorExercizeFolder)
            If localReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return localReadyState
            End If

            localReadyState = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(jalralorExercizeFolder)
            If localReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return localReadyState
            End If

            ' Requires the view named "JALRALOR" to be active and of table type. Test depends on
            ' this, because hasFieldCategory casts the current view to a TableView.
            localReadyState = My.Component.PreTest.isCurrentViewActive("JALRALOR", OutlookInterop.OlViewType.olTableView, jalralorExercizeFolder)
            If localReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return localReadyState
            End If

            Dim i As Integer
            ' The first of the three category names that is no longer present returns that check's
            ' state, and the remaining names are not checked.
            For i = 1 To 3
                localReadyState = My.Component.PreTest.hasStillCategory(My.Component.Resources.AuResources.GetStringValue("category_name_" & i.ToString()))
                If localReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Return localReadyState
                End If
            Next

            ' Contacts tagged contact-9 through contact-16, eight in all, must still be
            ' correct. The first bad one shows the General_Message_D warning and restarts the
            ' attempt.
            For i = 9 To 16

                ' If the tagged object is found but is not a ContactItem, CType throws and the
                ' failure is reported under the PreTest error number.
                contactItem = CType(jalralorManager.getObjectTaggedFromFolder("contact-" & i.ToString(), jalralorExercizeFolder), OutlookInterop.ContactItem)

                If Not (My.Component.PreTest.isCorrectContact(contactItem, True)) Then
                    With messageBoxContent
                        .Message = My.Component.Resources.AuResources.GetStringValue("General_Message_D")
                        .Title = My.Component.Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    ' Asks the host to show the warning dialog and restart the attempt. The
                    ' message box content is filled in only on this path.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
                End If
            Next i

            localReadyState = My.Component.PreTest.FinalTasks()
            If localReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return localReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim wrappedException As New WindowsApplicationException(
                    "Une erreur est survenue durant la phase de pré-test de la classe : " & _
                    Me.GetType().ToString(), ex)
            wrappedException.ErrorNumber = enuExceptionNumber.AU7x6411_PreTest_Error
            Trace.TraceError("Error : " & wrappedException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw wrappedException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Always replaces the caller's result with a new Result. The score is all or nothing: 0 when
    ''' the view still has the Keywords column and 100 when it does not. The Ok state is returned in
    ''' both cases.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try

            ' Example: if the view's columns include one whose property is
            ' urn:schemas-microsoft-com:office:office#Keywords, the learner gets 0 and
            ' Html_Response_A; otherwise the learner gets 100 and the well-done message.
            If hasFieldCategory() Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim wrappedException As New WindowsApplicationException(
                         "Une erreur est survenue durant la phase du test de la classe : " & _
                         Me.GetType().ToString(), ex)
            wrappedException.ErrorNumber = enuExceptionNumber.AU7x6411_Test_Error
            Trace.TraceError("Error : " & wrappedException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw wrappedException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Undoes the exercise. It restores user parameters, empties every contact's categories in the
    ''' exercise folder, deletes the view, restores registry values, then runs the final tasks with
    ''' Paths.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim jalralorExercizeFolder As OutlookInterop.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            Dim localReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If localReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On an early exit, registry values are restored unless the state is
                ' ShowDialogAndWaitForManualAction. In that case they stay as they are, and the
                ' learner's session is left waiting for manual action.
                If localReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return localReadyState
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            jalralorExercizeFolder = jalralorManager.getJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderContacts)

            ' When the folder cannot be found, the category clearing is skipped and cleanup
            ' continues with the view deletion.
            If (jalralorExercizeFolder IsNot Nothing) Then
                Dim item As Object
                ' Only ContactItems are changed. Each one has its categories emptied and is saved
                ' individually, and other item types in the folder are left untouched.
                For Each item In jalralorExercizeFolder.Items
                    If (TypeOf item Is OutlookInterop.ContactItem) Then
                        CType(item, OutlookInterop.ContactItem).Categories = String.Empty
                        CType(item, OutlookInterop.ContactItem).Save()
                    End If
                Next
                jalralorExercizeFolder = Nothing
            End If

            ' The folder is looked up again here because the local reference was cleared above, or
            ' was never found.
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderContacts))

            ' Runs after the folder cleanup, so that settings are put back only once the exercise
            ' data has been reset.
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            My.Component.TestComplete.FinalTasks(Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim wrappedException As New WindowsApplicationException(
                        "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                        Me.GetType().ToString(), ex)
            wrappedException.ErrorNumber = enuExceptionNumber.AU7x6411_TestComplete_Error
            Trace.TraceError("Error : " & wrappedException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw wrappedException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

#Region "Méthodes privées"

    ''' <summary>
    ''' Returns True as soon as any direct column element of the current table view's XML has a prop
    ''' child whose first text is the Keywords property, which Outlook uses for item categories. It
    ''' returns False when no column matches.
    ''' </summary>
    Private Function hasFieldCategory() As Boolean
        TraceHelp.DebutTrace(Me.GetType().ToString(), "hasFieldCategory")

        ' on s'assure d'etre sur la bonne vue
        updateCurrentView()

        ' CType throws if the current view is not a table view. PreTest has already required
        ' the "JALRALOR" table view to be active.
        Dim tableView As OutlookInterop.TableView = CType(ApplicationManager.Application.ActiveExplorer().CurrentFolder.CurrentView, OutlookInterop.TableView)

        Dim columns As XmlNodeList
        Dim xmlDoc As XmlDocument = New XmlDocument

        xmlDoc.LoadXml(tableView.XML)
        ' Only column elements directly under the view's root element are searched. Columns nested
        ' deeper are not seen.
        columns = xmlDoc.DocumentElement.SelectNodes("column")

        For Each column As XmlNode In columns
            ' The prop check comes first so that columns without a prop child are skipped rather
            ' than dereferenced. The property name must match exactly, including case.
            If column.SelectSingleNode("prop") IsNot Nothing AndAlso column.SelectSingleNode("prop").FirstChild.Value = "urn:schemas-microsoft-com:office:office#Keywords" Then
                Return (True)
            End If
        Next

        TraceHelp.FinTrace(Me.GetType().ToString(), "hasFieldCategory")
        Return (False)
    End Function

    ''' <summary>
    ''' Saves "JALRALOR", keeps a copy of its XML, applies and deletes a temporary "JALRALOR1"
    ''' view, then writes the copy back, saves and reapplies "JALRALOR". The copy is taken after
    ''' the first Save, so the restored view holds the learner's last saved changes. "JALRALOR1"
    ''' must be deleted before "JALRALOR" is reapplied.
    ''' </summary>
    Private Sub updateCurrentView()
        ' Views("JALRALOR") must already exist on the current folder, as created in InitComplete,
        ' or these view calls fail.
        ApplicationManager.Application.ActiveExplorer().CurrentFolder.Views("JALRALOR").Save()
        Dim xml As String = ApplicationManager.Application.ActiveExplorer().CurrentFolder.Views("JALRALOR").XML
        ' A different temporary view, a contact list sorted by company, is applied between the
        ' save and the restore, so "JALRALOR" is applied afresh at the end rather than just
        ' staying current.
        jalralorManager.applyFolderView("JALRALOR1", ApplicationManager.Application.ActiveExplorer().CurrentFolder, Tools.JalralorFolderManager.viewType.contactListView, Tools.JalralorFolderManager.sort.byCompany, False)
        ApplicationManager.Application.ActiveExplorer().CurrentFolder.Views("JALRALOR1").Delete()
        ' The copy taken before the switch is written back, so whatever "JALRALOR" held after its
        ' first save is what gets saved and applied again.
        ApplicationManager.Application.ActiveExplorer().CurrentFolder.Views("JALRALOR").XML = xml
        ApplicationManager.Application.ActiveExplorer().CurrentFolder.Views("JALRALOR").Save()
        ApplicationManager.Application.ActiveExplorer().CurrentFolder.Views("JALRALOR").Apply()
    End Sub

#End Region

End Class
