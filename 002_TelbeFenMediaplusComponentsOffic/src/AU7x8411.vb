' Runs one assessed exercise in Outlook through the base unit's phase methods. Each phase chains
' helper checks from My.Component that return a ReadyState, and the first check that is not Ok is
' handed back as it is. Only a full pass ends in the matching MyBase call. The phases share three
' fields: the user parameters saved in PreInit and restored in TestComplete, the manager that
' creates the exercise folder and views and finds them again, and the helper that displays
' windows. A WindowsApplicationException is rethrown unchanged; any other exception is wrapped in
' one that carries the phase's own error number.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Outlook
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Common.Exceptions
Imports System.Runtime.InteropServices
Imports System.Threading
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports System.Xml

''' <summary>
''' One exercise unit: PreInit checks the environment and saves user settings, Init builds the
''' Contacts exercise folder, categories and items, InitComplete sets the JALRALOR view, PreTest
''' checks the state, Test grades the view, TestComplete clears categories, removes the view and
''' restores settings.
''' </summary>
Friend Class AU7x8411
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Holds the registry and user settings captured by SaveRegistryValues and SaveParamUser in
    ''' PreInit. TestComplete hands the same instance to RestoreRegistryValues and RestoreParamUser,
    ''' so the phases must run on one instance of this unit for the saved values to be there.
    ''' </summary>
    Dim myUserParameters As New UserParameters
    ''' <summary>
    ''' Shared by every phase. Init creates the exercise folder under Contacts through it. PreTest
    ''' and TestComplete find that folder again with getJalralorExerciseFolder, and the view methods
    ''' add and remove the named views.
    ''' </summary>
    Dim jalralorManager As New JalralorFolderManager
    ''' <summary>
    ''' Opens the Contacts explorer in PreInit and shows the exercise folder in Init.
    ''' </summary>
    Dim myCommon As New Tools.Common
    Dim myDialogBox As New DialogBox

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Passes reads and writes straight through to MyBase.Paths, so the value the base holds is the
    ''' one used by PreInit's CommonTasks, Init's item creation and TestComplete's FinalTasks.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return MyBase.Paths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

    ''' <summary>
    ''' Runs the checks in a fixed order: resources, application, no open dialog box, common tasks,
    ''' account, final tasks. Each one can end the phase early with its own ReadyState. In that case
    ''' MyBase.PreInit is not called, but any settings already saved stay in myUserParameters.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Dim myReadyState As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            myReadyState = My.Component.PreInit.initAU(Resources)

            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

            myReadyState = My.Component.PreInit.IsValidApplication

            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

            myReadyState = My.Component.PreInit.IsDialogBoxClosed

            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

            ' Registry values are captured before CommonTasks and the account check run, so they
            ' are already held in myUserParameters by the time any later check returns early.
            ' TestComplete restores them from there.
            My.Component.PreInit.SaveRegistryValues(myUserParameters)

            myReadyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)

            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

            myReadyState = My.Component.PreInit.isCorrectAccount

            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

            ' User parameters are saved only once the account check has passed. TestComplete pairs
            ' this call with RestoreParamUser.
            My.Component.PreInit.SaveParamUser(myUserParameters)

            'Affichage du dossier Contacts
            myCommon.displayExplorer(OlDefaultFolders.olFolderContacts, OlWindowState.olMaximized)

            ' An Ok result from FinalTasks falls through past the Try block to MyBase.PreInit. Any
            ' other result is returned here.
            myReadyState = My.Component.PreInit.FinalTasks

            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If

        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException keeps its own error
            ' number. Only other exceptions reach the wrapping handler below.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim myWindowsApplicationException As New TelbeFen.Common.Exceptions.WindowsApplicationException _
            ("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, _
            ex)
            ' The phase-specific member of enuExceptionNumber tells callers which phase failed.
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU7x8411_PreInit_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Builds the exercise in this order: common tasks, exercise folder, missing categories, items,
    ''' address-book flag, and then display. The display step makes the new folder the active
    ''' explorer's folder, which the later phases rely on.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim newFolder As MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Dim myReadyState As Base.AssignedUnit.ReadyState

            myReadyState = My.Component.Init.CommonTasks()

            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return myReadyState
            End If

            Dim folderInfos As New Base.Component.FolderInfos()
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            folderInfos.DestinationFolder = Me.Paths.Workingfolder
            ' The folder returned here is used for the rest of Init: it is filled with items,
            ' flagged for the address book and then displayed.
            newFolder = jalralorManager.createJalralorExerciseFolder(OlDefaultFolders.olFolderContacts)

            ' Counts down from 3 to 1 and adds only the names category_name_i that the default
            ' store does not already list. A lookup that gives Nothing counts as absent. The color
            ' depends on i: 1 is red, 2 is green, 3 is blue. For example, if only category_name_2
            ' exists, i = 3 adds a blue category, i = 2 adds nothing and i = 1 adds a red one. A
            ' category that already exists keeps whatever color it has.
            For i As Integer = 3 To 1 Step -1
                If My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.Categories.Item(My.Component.Resources.AuResources.GetStringValue("category_name_" & i.ToString)) Is Nothing Then
                    If i = 1 Then
                        My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.Categories.Add(My.Component.Resources.AuResources.GetStringValue("category_name_" & i.ToString), OlCategoryColor.olCategoryColorRed)
                    End If
                    If i = 2 Then
                        My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.Categories.Add(My.Component.Resources.AuResources.GetStringValue("category_name_" & i.ToString), OlCategoryColor.olCategoryColorGreen)
                    End If
                    If i = 3 Then
                        My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.Categories.Add(My.Component.Resources.AuResources.GetStringValue("category_name_" & i.ToString), OlCategoryColor.olCategoryColorBlue)
                    End If
                    ' The pause follows only an actual add, so the loop waits at most three times
                    ' 100 ms.
                    Thread.Sleep(100)
                End If
            Next

            ' Fills the new folder from the unit's Paths. PreTest later checks the item count of
            ' this folder and looks up the contacts tagged contact-9 to contact-16 among these
            ' items.
            jalralorManager.createJalralorItems(newFolder, Paths)

            ' Makes the folder's contacts appear in the Outlook Address Book.
            newFolder.ShowAsOutlookAB = True

            ' After this call, InitComplete reaches the folder only through
            ' ActiveExplorer.CurrentFolder, and PreTest checks it with isFolderActive.
            myCommon.displayFolder(newFolder)

            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myWindowsApplicationException As New TelbeFen.Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
                 ex)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU7x8411_Init_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myWindowsApplicationException
        Finally
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            Dim myReadyState As Base.AssignedUnit.ReadyState

            myReadyState = My.Component.InitComplete.CommonTasks()

            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return myReadyState
            End If

            ' Targets the active explorer's current folder, which is the exercise folder
            ' because Init displayed it. The view is named JALRALOR and sorted by category.
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, JalralorFolderManager.viewType.contactListView411, _
                                       JalralorFolderManager.sort.byCategory, False)

            ' updateCurrentView looks JALRALOR up by name, so it must follow the
            ' applyFolderView call that sets it up.
            updateCurrentView()
            myReadyState = My.Component.InitComplete.FinalTasks(True)

            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return myReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myWindowsApplicationException As New TelbeFen.Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
                 ex)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU7x8411_InitComplete_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks, in order: common tasks, an explorer showing contact items, the exercise folder
    ''' present and active, its item count, JALRALOR as the current table view, the three categories
    ''' still present, and contacts 9 to 16. The first check that fails decides the returned state.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim myReadyState As Base.AssignedUnit.ReadyState, newFolder As MAPIFolder = Nothing, myMessageBoxContent As New MessageBoxContent

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            myReadyState = My.Component.PreTest.CommonTasks

            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.hasExplorer

            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

            ' Activation comes between hasExplorer and hasCorrectExplorer, so the ActiveExplorer
            ' read on the next line is taken after the application has been brought up.
            My.Component.ApplicationManager.Activate(False)

            myReadyState = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer, OlItemType.olContactItem)
            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

            ' The lookup result goes straight to FolderExists, so the checks that use newFolder
            ' run only after that check has passed.
            newFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderContacts)

            myReadyState = My.Component.PreTest.FolderExists(newFolder)

            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.isFolderActive(newFolder)

            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(newFolder)

            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

            ' Demanding a table view here is what lets Test cast CurrentView to TableView.
            myReadyState = My.Component.PreTest.isCurrentViewActive("JALRALOR", OlViewType.olTableView, newFolder)

            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

            ' Each category name from Init must still exist. The first missing one returns that
            ' check's ReadyState, and the later names are not checked.
            For i As Integer = 1 To 3
                myReadyState = My.Component.PreTest.hasStillCategory(My.Component.Resources.AuResources.GetStringValue("category_name_" & i.ToString))

                If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Return myReadyState
                End If
            Next

            ' Walks the eight contacts tagged contact-9 through contact-16 in the exercise folder.
            ' The first one that isCorrectContact rejects ends PreTest with a warning box, and the
            ' remaining contacts are not checked.
            For i As Integer = 9 To 16
                If Not My.Component.PreTest.isCorrectContact(CType(jalralorManager.getObjectTaggedFromFolder("contact-" & i.ToString, newFolder), ContactItem), True) Then
                    myMessageBoxContent.Message = My.Component.Resources.AuResources.GetStringValue("General_Message_D")
                    myMessageBoxContent.Title = My.Component.Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    myMessageBoxContent.Buttons = MessageBoxButtons.OK
                    myMessageBoxContent.Icon = MessageBoxIcon.Exclamation

                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    ' ShowDialogAndStartAgain carries the message box content built above instead
                    ' of an Ok state.
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, myMessageBoxContent)
                End If
            Next

            myReadyState = My.Component.PreTest.FinalTasks()

            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myWindowsApplicationException As New TelbeFen.Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, _
                 ex)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU7x8411_PreTest_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The grade lives in result while the returned ReadyState stays Ok. A failing exercise is
    ''' therefore reported through Score 0 and a message, not through the state. result is replaced
    ''' at the start, so nothing from an earlier call carries over.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Interfaces.AssignedUnit.Result
        Try
            ' Runs the view round trip first, so the XML read below is that of the re-applied
            ' JALRALOR view. The cast to TableView fails if the current view is not a table
            ' view; PreTest checks for olTableView through isCurrentViewActive.
            updateCurrentView()
            Dim currentView As TableView = My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView, xmlDoc As New Xml.XmlDocument

            xmlDoc.LoadXml(currentView.XML)

            ' Selects the column elements directly under the view XML's root element. The category
            ' check and the column count below both work on this same set of columns.
            Dim xmlFields As Xml.XmlNodeList = xmlDoc.DocumentElement.SelectNodes("column")

            'Vérifie si le champ au n'est pas mis
            If hasFieldCategory(xmlFields) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The minimum number of columns comes from the resource var_countColumn through CDbl.
            ' For example, if that resource held 5, a view with 4 columns would score 0 with
            ' Html_Response_A, and one with 5 or more would pass. The category check runs first,
            ' so a view with a category column scores 0 whatever its column count.
            If xmlDoc.DocumentElement.SelectNodes("column").Count < CDbl(My.Component.Resources.AuResources.GetStringValue("var_countColumn")) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when there is no category column and the column count is high enough.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myWindowsApplicationException As New TelbeFen.Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, _
                 ex)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU7x8411_Test_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myWindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes the exercise: it restores user parameters, strips categories from the exercise
    ''' contacts, deletes the JALRALOR view, restores registry values and runs the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Dim newFolder As MAPIFolder = Nothing, myReadyState As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            myReadyState = My.Component.TestComplete.CommonTasks

            ' When the common tasks are not Ok, registry values are still restored unless the
            ' state is ShowDialogAndWaitForManualAction. The state is then returned without the
            ' folder cleanup or RestoreParamUser.
            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(myUserParameters)
                End If

                Return myReadyState
            End If

            My.Component.TestComplete.RestoreParamUser(myUserParameters)

            newFolder = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderContacts)

            ' Only ContactItem entries are touched. Each one gets an empty Categories value and is
            ' saved, while other item types are left as they are. The whole loop is skipped when
            ' the folder cannot be found.
            If newFolder IsNot Nothing Then
                For Each obj As Object In newFolder.Items
                    If TypeOf obj Is ContactItem Then
                        CType(obj, ContactItem).Categories = String.Empty
                        CType(obj, ContactItem).Save()
                    End If
                Next

                newFolder = Nothing
            End If

            ' Looks the folder up again and passes the result to deleteJalralorView, which removes
            ' the view that InitComplete set up on that folder.
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderContacts))

            ' Registry values are put back only after the folder cleanup, and before FinalTasks
            ' receives the unit's Paths.
            My.Component.TestComplete.RestoreRegistryValues(myUserParameters)

            myReadyState = My.Component.TestComplete.FinalTasks(Me.Paths)

            If myReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myWindowsApplicationException As New TelbeFen.Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, _
                 ex)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU7x8411_TestComplete_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myWindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Returns True as soon as any column has a prop child whose first child's value is the
    ''' Keywords schema name, which is the property Outlook view XML uses for a Categories column.
    ''' For example, a column element holding a prop with that name makes Test score 0. Columns
    ''' without a prop are skipped, and only the first prop of each column is read.
    ''' </summary>
    Private Function hasFieldCategory(ByVal xmlFields As Xml.XmlNodeList) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "hasFieldCategory")
        For Each xmlField As Xml.XmlNode In xmlFields
            If xmlField.SelectSingleNode("prop") IsNot Nothing AndAlso xmlField.SelectSingleNode("prop").FirstChild.Value = "urn:schemas-microsoft-com:office:office#Keywords" Then
                Return True
            End If
        Next
        TraceHelp.FinTrace(Me.GetType.ToString, "hasFieldCategory")
        Return False
    End Function

    ''' <summary>
    ''' Re-applies the JALRALOR view by switching to a temporary view and back, keeping its XML
    ''' unchanged.
    ''' </summary>
    Private Sub updateCurrentView()
        ' Saves the view before reading its XML, so the copy taken below holds the view as it
        ' stands in the explorer. Requires a view named JALRALOR on the active folder;
        ' Views.Item fails otherwise.
        My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.Views.Item("JALRALOR").Save()

        Dim viewXML As String

        ' Captured after the save above and before the temporary view replaces JALRALOR as the
        ' current view.
        viewXML = My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.Views.Item("JALRALOR").XML

        ' Switches the folder to a temporary view JALRALOR1, so that JALRALOR is applied
        ' afresh afterwards rather than staying the current view throughout.
        jalralorManager.applyFolderView("JALRALOR1", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, JalralorFolderManager.viewType.contactListView, _
                        JalralorFolderManager.sort.byCompany, False)

        ' The temporary view is deleted before JALRALOR gets its saved XML back, so only
        ' JALRALOR remains after this call.
        My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.Views.Item("JALRALOR1").Delete()
        My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.Views.Item("JALRALOR").XML = viewXML

        My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.Views.Item("JALRALOR").Save()
        ' Saving then applying leaves JALRALOR as the current view; Test reads CurrentView
        ' right after this call and relies on it.
        My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.Views.Item("JALRALOR").Apply()

    End Sub

#Region "Enum"

    ''' <summary>
    ''' Each member is the shared base plus a distinct offset from 1 to 7, so each phase's error
    ''' number stays unique. Each phase's catch block assigns its own member as the ErrorNumber of
    ''' the wrapping exception.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x8411_PreInit_Error = &H4716BD6 + 1
        AU7x8411_Init_Error = &H4716BD6 + 2
        AU7x8411_InitComplete_Error = &H4716BD6 + 3
        AU7x8411_PreTest_Error = &H4716BD6 + 4
        AU7x8411_Test_Error = &H4716BD6 + 5
        AU7x8411_TestComplete_Error = &H4716BD6 + 6
        AU7x8411_hasFieldCategory_Error = &H4716BD6 + 7
    End Enum
#End Region

End Class
