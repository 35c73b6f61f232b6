' Runs an Outlook exercise through the assigned-unit lifecycle. PreInit checks and prepares the
' Outlook session and saves user settings. Init builds the exercise contacts folder and its items.
' InitComplete records the expected member addresses and the start time. PreTest checks that the
' user is in that folder, Test grades the work, and TestComplete closes and deletes what the user
' made and restores the settings. Grading looks for distribution lists created after the start
' time, keeps those whose subject matches a resource title, and gives 100 only if one of them has
' a member whose address is in the expected list. Predicates passed to List methods read the
' shared fields currentDistList and memberAddress, so each field is set just before the search
' that uses it.
Imports TelbeFen.Common.Logger
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component

''' <summary>
''' Overrides each lifecycle phase of AssignedUnitModel. On success, each override returns the base
''' implementation's state, except Test, which returns Ok itself. Each phase rethrows
''' WindowsApplicationException unchanged and wraps any other exception with that phase's number
''' from enuExceptionNumber.
''' </summary>
Friend Class AU7x8307
    Inherits AssignedUnitModel

#Region "Variable"

#Region "Private"
    ''' <summary>
    ''' SaveRegistryValues and SaveParamUser fill this in PreInit, and RestoreParamUser and
    ''' RestoreRegistryValues read it back in TestComplete, so the same instance must live across
    ''' all phases.
    ''' </summary>
    Dim userParameters As New Tools.UserParameters
    Dim jalralorManager As New Tools.JalralorFolderManager
    Dim common As New Tools.Common
    Dim dialogBox As New Tools.DialogBox

    ''' <summary>
    ''' GetListOfNewListDist rebuilds this in Test and again in TestComplete, so TestComplete also
    ''' cleans up lists made after grading.
    ''' </summary>
    Dim newDistLists As List(Of OutlookInterop.DistListItem)
    ''' <summary>
    ''' Set at the end of InitComplete. Only lists whose CreationTime is strictly later than this
    ''' value count as new.
    ''' </summary>
    Dim dateInit As DateTime
    ''' <summary>
    ''' Current item for the equalItem predicate; callers assign it before each Exists call that
    ''' uses equalItem.
    ''' </summary>
    Dim currentDistList As OutlookInterop.DistListItem
    ''' <summary>
    ''' Expected member addresses, built in InitComplete from eight contact resources.
    ''' </summary>
    Dim contacts As New List(Of String)
    ''' <summary>
    ''' Address of the member that findContact is checking at the moment; findContactName compares
    ''' against it.
    ''' </summary>
    Dim memberAddress As String = String.Empty
    ''' <summary>
    ''' Lists found open in an inspector during the last GetListOfNewListDist call; Test uses it to
    ''' bring an open window to the front.
    ''' </summary>
    Dim openedDistListItems As List(Of OutlookInterop.DistListItem)
#End Region

    ''' <summary>
    ''' One error number per phase or helper, each consecutive with the last; every catch block
    ''' stamps its own value on the wrapped exception so the failing step can be told apart.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x8307_PreInit_Error = 74541944
        AU7x8307_Init_Error = 74541945
        AU7x8307_InitComplete_Error = 74541946
        AU7x8307_PreTest_Error = 74541947
        AU7x8307_Test_Error = 74541948
        AU7x8307_TestComplete_Error = 74541949
        AU7x8307_GetListOfNewListDist_Error = 74541950
    End Enum

#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the V2016 Outlook Paths type. The getter casts the base value
    ''' with CType, which throws if the base holds an unrelated type.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths
        Get
            Return CType(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region "Pre_initialisation"
    ''' <summary>
    ''' Runs the checks in order and returns the first state that is not Ok: resources, application
    ''' validity, no open dialog, common tasks, then the account check. Registry values are saved
    ''' before CommonTasks, and user parameters are saved after the account check; TestComplete
    ''' restores both.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim ret As ReadyState = My.Component.PreInit.initAU(MyBase.Resources)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then Return ret


            ret = My.Component.PreInit.IsValidApplication()
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then Return ret

            ret = My.Component.PreInit.IsDialogBoxClosed()
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then Return ret

            My.Component.PreInit.SaveRegistryValues(userParameters)

            ret = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then Return ret

            ret = My.Component.PreInit.isCorrectAccount()
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then Return ret

            My.Component.PreInit.SaveParamUser(userParameters)
            ' Shows the default Contacts folder maximized, so the session starts in a contacts
            ' view, which PreTest later requires of the active explorer.
            common.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderContacts, OutlookInterop.OlWindowState.olMaximized)

            ret = My.Component.PreInit.FinalTasks()
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ret
            End If

        Catch WindowsAppEx As WindowsApplicationException
            ' Errors already wrapped by the helpers pass through untouched, so their own error
            ' number survives.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and the PreInit number, logged,
            ' and rethrown, with the original kept as the inner exception.
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU7x8307_PreInit_Error
            Trace.TraceError("Error : " & WindowsAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw WindowsAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        Return MyBase.PreInit()
    End Function

#End Region

#Region "Initialisation"
    ''' <summary>
    ''' Creates the exercise folder under Contacts, fills it using Paths, and displays it. PreTest
    ''' and GetListOfNewListDist both look this folder up later.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim myFolder As OutlookInterop.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            Dim ret As ReadyState = My.Component.Init.CommonTasks()
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return ret
            End If

            Dim folderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            folderInfos.DestinationFolder = Me.Paths.Workingfolder

            myFolder = jalralorManager.createJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderContacts)
            ' ShowAsOutlookAB makes the folder appear in the Outlook Address Book, so its contacts
            ' can be picked as list members.
            myFolder.ShowAsOutlookAB = True

            jalralorManager.createJalralorItems(myFolder, Paths)
            common.displayFolder(myFolder)

            My.Component.Init.FinalTasks()

        Catch WindowsAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU7x8307_Init_Error
            Trace.TraceError("Error : " & WindowsAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw WindowsAppEx
        Finally

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init
    End Function
#End Region

#Region "Completer l'initialisation"
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            Dim ret As ReadyState = My.Component.InitComplete.CommonTasks()
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return ret
            End If
            For i As Integer = 9 To 16 Step 1
                contacts.Add(Resources.GetStringValue("contact-" & i.ToString & "_property_firstname").Substring(0, 1).ToLower() & Resources.GetStringValue("contact-" & i.ToString & "_property_lastname").ToLower() & "@jalralor.example")
            Next
            ' Taken after Init has created the exercise items, so those items are not counted as
            ' lists the user made.
            dateInit = Now()

            ret = My.Component.InitComplete.FinalTasks(True)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return ret
            End If

        Catch WindowsAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU7x8307_InitComplete_Error
            Trace.TraceError("Error : " & WindowsAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw WindowsAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function

#End Region

#Region "Pre-test"
    ''' <summary>
    ''' Returns the first failing check: common tasks; an explorer exists; after Outlook is
    ''' activated, the active explorer shows contact items; the exercise folder exists; and it is
    ''' the active folder.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim contactFolder As OutlookInterop.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim ret As ReadyState = My.Component.PreTest.CommonTasks()
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then Return ret

            ret = My.Component.PreTest.hasExplorer()
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then Return ret
            My.Component.ApplicationManager.Activate(False)
            ' The explorer is read only after Activate, so the check sees the window Outlook
            ' brings forward.
            ret = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer(), OutlookInterop.OlItemType.olContactItem)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then Return ret


            contactFolder = jalralorManager.getJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderContacts)
            ret = My.Component.PreTest.FolderExists(contactFolder)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then Return ret

            ret = My.Component.PreTest.isFolderActive(contactFolder)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then Return ret

            ret = My.Component.PreTest.FinalTasks()
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ret
            End If

        Catch WindowsAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU7x8307_PreTest_Error
            Trace.TraceError("Error : " & WindowsAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw WindowsAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Grades the current Outlook state. A score of 0 with Html_Response_SRF means there is no new
    ''' list or none carries the expected title. A score of 0 with Html_Response_A means no titled
    ''' list holds an expected member. Otherwise the score is 100 with the well-done message. Every
    ''' outcome returns Ok; only exceptions signal failure.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        result = New AssignedUnit.Result()

        Try
            newDistLists = GetListOfNewListDist()

            If newDistLists.Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Saves each new list, then brings the first list window found open to the front, if
            ' there is one.
            newDistLists.ForEach(AddressOf saveDistList)
            If openedDistListItems.Count > 0 Then openedDistListItems.Item(0).GetInspector.Activate()

            ' Keeps only new lists whose subject equals the var_titlelist resource, ignoring case.
            Dim taskDistList As List(Of OutlookInterop.DistListItem) = newDistLists.FindAll(AddressOf findDistListName)
            If taskDistList.Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Keeps the titled lists that GetListOfNewListDist also found open in an inspector;
            ' the first of them is activated.
            Dim openedWindow As IEnumerable(Of OutlookInterop.DistListItem) = (From distList As OutlookInterop.DistListItem In taskDistList _
                                                                        Where openedDistListItems.Contains(distList))

            Dim openedDistList As List(Of OutlookInterop.DistListItem) = (From distList As OutlookInterop.DistListItem In openedWindow _
                                                                  ).ToList()

            If openedDistList.Count > 0 Then openedDistList.Item(0).GetInspector.Activate()

            ' Finds the first titled list holding an expected member. If that list is open, its
            ' window is activated last so it ends up in front.
            Dim contactDistList As OutlookInterop.DistListItem = taskDistList.Find(AddressOf findContact)
            If contactDistList Is Nothing Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                If openedDistList.Contains(contactDistList) Then contactDistList.GetInspector.Activate()
            End If


            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch WindowsAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU7x8307_Test_Error
            Trace.TraceError("Error : " & WindowsAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw WindowsAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "Completer le test"
    ''' <summary>
    ''' Undoes the exercise. It restores user parameters, closes open windows of new lists without
    ''' saving, and deletes new lists from the default Contacts folder and from the exercise folder.
    ''' It then restores registry values and runs the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim ret As ReadyState = My.Component.TestComplete.CommonTasks()
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' When the common tasks stop early, the registry is restored at once, except when
                ' the state is ShowDialogAndWaitForManualAction, in which case nothing is restored
                ' here.
                If ret.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then My.Component.TestComplete.RestoreRegistryValues(userParameters)
                Return ret
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            newDistLists = GetListOfNewListDist()

            ' Walks the inspectors from last to first, so closing one does not shift the indexes
            ' still to visit; olDiscard closes the window without saving.
            For k As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                Dim inspector As OutlookInterop.Inspector = My.Component.ApplicationManager.Application.Inspectors(k)
                If TypeOf inspector.CurrentItem Is OutlookInterop.DistListItem Then
                    If common.isInspectorOpened(inspector) Then
                        currentDistList = CType(inspector.CurrentItem, OutlookInterop.DistListItem)
                        ' equalItem reads currentDistList, so it is assigned just before Exists
                        ' runs.
                        If newDistLists.Exists(AddressOf equalItem) AndAlso common.isInspectorOpened(currentDistList.GetInspector) Then
                            currentDistList.GetInspector.Close(OutlookInterop.OlInspectorClose.olDiscard)
                        End If
                    End If
                End If
            Next

            Dim objFolder As OutlookInterop.MAPIFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderContacts)
            Dim i As Integer = 0

            ' The same backward walk over the default Contacts folder removes any list whose
            ' creation time matches a new list. The loop index goes into the delete name; for
            ' example, item 3 gives JALRALORDelDistList3.
            For i = objFolder.Items.Count To 1 Step -1
                Dim item As Object = objFolder.Items(i)
                If TypeOf item Is OutlookInterop.DistListItem Then
                    currentDistList = CType(item, OutlookInterop.DistListItem)
                    If newDistLists.Exists(AddressOf equalItem) Then jalralorManager.deleteCompleteItem(currentDistList, "JALRALORDelDistList" & i.ToString())
                End If
            Next

            ' The exercise folder gets the same cleanup only when it can still be found.
            objFolder = jalralorManager.getJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderContacts)
            If Not objFolder Is Nothing Then
                Dim j As Integer = 0
                For j = objFolder.Items.Count To 1 Step -1
                    Dim item As Object = objFolder.Items(j)
                    If TypeOf item Is OutlookInterop.DistListItem Then
                        currentDistList = CType(item, OutlookInterop.DistListItem)
                        If newDistLists.Exists(AddressOf equalItem) Then jalralorManager.deleteCompleteItem(currentDistList, "JALRALORDelDistList" & j.ToString())
                    End If
                Next
            End If

            ' Registry values are restored only after all deletions, just before the final tasks
            ' receive Paths.
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            ret = My.Component.TestComplete.FinalTasks(Paths)
            If ret.ReadyState <> ReadyState.EnuReadyState.Ok Then Return ret

        Catch WindowsAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU7x8307_TestComplete_Error
            Trace.TraceError("Error : " & WindowsAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw WindowsAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

#Region "Fonctions"

    ''' <summary>
    ''' Collects lists created after dateInit from three places, in order: open inspectors, the
    ''' default Contacts folder, then the exercise folder. Inspector items also go into
    ''' openedDistListItems, which is reset on every call. A folder item is skipped when a list with
    ''' the same CreationTime has already been collected. If dateInit was never set, its default
    ''' DateTime value is earlier than any creation time, so every list would count.
    ''' </summary>
    Private Function GetListOfNewListDist() As List(Of OutlookInterop.DistListItem)
        Dim listItems As New List(Of OutlookInterop.DistListItem)
        Dim inspector As OutlookInterop.Inspector = Nothing
        Dim ObjFolder As OutlookInterop.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "GetListOfNewListDist")
        Try
            openedDistListItems = New List(Of OutlookInterop.DistListItem)
            'Récupération des DistListItem ouvert dans outlook
            For Each inspector In My.Component.ApplicationManager.Application.Inspectors
                If TypeOf inspector.CurrentItem Is OutlookInterop.DistListItem Then
                    If DirectCast(inspector.CurrentItem, OutlookInterop.DistListItem).CreationTime > dateInit Then
                        listItems.Add(CType(inspector.CurrentItem, OutlookInterop.DistListItem))
                        openedDistListItems.Add(CType(inspector.CurrentItem, OutlookInterop.DistListItem))
                    End If
                End If
            Next

            ObjFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderContacts)
            For Each item As Object In ObjFolder.Items
                If TypeOf item Is OutlookInterop.DistListItem Then
                    currentDistList = CType(item, OutlookInterop.DistListItem)
                    ' Sets currentDistList first because equalItem compares against it; the Exists
                    ' call then checks the lists collected so far.
                    If Not listItems.Exists(AddressOf equalItem) AndAlso currentDistList.CreationTime > dateInit Then
                        listItems.Add(currentDistList)
                    End If
                End If
            Next


            ObjFolder = jalralorManager.getJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderContacts)
            ' The exercise folder may be missing, in which case only the inspectors and the
            ' default folder are searched.
            If Not ObjFolder Is Nothing Then
                For Each item As Object In ObjFolder.Items
                    If TypeOf item Is OutlookInterop.DistListItem Then
                        currentDistList = CType(item, OutlookInterop.DistListItem)
                        If Not listItems.Exists(AddressOf equalItem) AndAlso currentDistList.CreationTime > dateInit Then
                            listItems.Add(currentDistList)
                        End If
                    End If
                Next
            End If


        Catch WindowsAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetListOfNewListDist")
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue dans la fonction GetListOfNewListDist de la classe : " & Me.GetType().ToString(), ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU7x8307_GetListOfNewListDist_Error
            Trace.TraceError("Error : " & WindowsAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetListOfNewListDist")
            Throw WindowsAppEx
        Finally

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "GetListOfNewListDist")
        Return listItems
    End Function

    ''' <summary>
    ''' Two lists count as the same item when their CreationTime values are equal; no other property
    ''' is compared.
    ''' </summary>
    Private Function equalItem(ByVal item As OutlookInterop.DistListItem) As Boolean
        If item.CreationTime = currentDistList.CreationTime Then Return True
        Return False
    End Function

    Private Sub saveDistList(ByVal item As OutlookInterop.DistListItem)
        item.Save()
    End Sub

    ''' <summary>
    ''' Members are 1-based, so the loop runs from 1 to MemberCount. Each address is stored in
    ''' memberAddress and matched against contacts, and the first match returns True. For example,
    ''' in a list of 3 members where member 2 matches, GetMember is called twice.
    ''' </summary>
    Private Function findContact(ByVal item As OutlookInterop.DistListItem) As Boolean
        If item.MemberCount = 0 Then Return False
        For index As Integer = 1 To item.MemberCount Step 1
            memberAddress = item.GetMember(index).Address
            If contacts.Exists(AddressOf findContactName) Then Return True
        Next
        Return False
    End Function

    Private Function findContactName(ByVal contactAddress As String) As Boolean
        ' The stored address and memberAddress are compared without regard to case.
        If String.Equals(contactAddress, memberAddress, StringComparison.OrdinalIgnoreCase) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' In Visual Basic, comparing a String to Nothing with = is also True for an empty string, so a
    ''' list with no subject or an empty one is rejected. Otherwise both sides are lowercased, so My
    ''' List and my list match.
    ''' </summary>
    Private Function findDistListName(ByVal item As OutlookInterop.DistListItem) As Boolean
        If item.Subject = Nothing Then Return False

        If item.Subject.ToLower = My.Component.Resources.AuResources.GetStringValue("var_titlelist").ToLower() Then Return True
        Return False
    End Function

#End Region

End Class
