' Implements one scored Outlook exercise through the overridden phases PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. It grades whether a contact created during the
' exercise carries a business address matching values from the component resources. PreInit
' records the user's ConfirmAddress registry value in userParameters, and TestComplete writes it
' back, so the second depends on the first having run. InitComplete stamps dateInit and clears
' John Barlow contacts; every later search counts only contacts whose CreationTime is after that
' stamp. Test scores 0 or 100 from the folder shown, the new contacts and findContact, while
' TestComplete closes and deletes those same new contacts. Each phase returns the first non-OK
' ReadyState from its helper steps, or wraps unexpected errors in a WindowsApplicationException
' carrying a phase-specific number from enuExceptionNumber.
Imports Microsoft.Win32
Imports Microsoft.Office.Interop.Outlook
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook

Friend Class AU7x6115
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Holds the user's original settings, captured in PreInit by SaveRegistryValues, SaveParamUser
    ''' and saveRegistryKey, and handed back in TestComplete to restore them; it must keep its
    ''' contents between those two phases.
    ''' </summary>
    Private userParameters As New UserParameters
    ''' <summary>
    ''' Performs every contact deletion, both the John Barlow cleanup in InitComplete and the
    ''' removal of new contacts in TestComplete, each call given a distinct name built from the loop
    ''' index.
    ''' </summary>
    Private jalralorManager As New JalralorFolderManager
    Private common As New Tools.Common
    Private dialogBox As New DialogBox
    ''' <summary>
    ''' Replaced wholesale by Test and TestComplete with the result of getListOfNewContact, so it
    ''' never carries contacts over from an earlier scan.
    ''' </summary>
    Private listContact As New List(Of ContactItem)
    ''' <summary>
    ''' Baseline set in InitComplete; a contact counts as new only if its CreationTime is strictly
    ''' later. Until InitComplete runs it holds DateTime.MinValue, so every contact would count as
    ''' new.
    ''' </summary>
    Private dateInit As DateTime
    ''' <summary>
    ''' Comparand for the equalItem predicate: code sets it to one contact, then calls Exists with
    ''' equalItem to ask whether a contact with the same CreationTime is already listed. Because it
    ''' is shared state, the assignment must come immediately before each such call.
    ''' </summary>
    Private currentContact As ContactItem

    ' Implémentation de la classe AssignedUnit
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ' Implémentation de la classe AssignedUnitModel
    Protected Shadows Property Paths() As Outlook.Component.Paths
        Get
            ' Shadows hides the base property but reads and writes the base storage, so code using
            ' either member sees the same Paths value.
            Return MyBase.Paths
        End Get
        Set(value As Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

    ''' <summary>
    ''' Runs the pre-initialisation checks in a fixed order and returns the first ReadyState that is
    ''' not OK, leaving later steps undone. SaveParamUser and saveRegistryKey run only after
    ''' CommonTasks and the account check pass, so an early return leaves
    ''' userParameters.confirmAddress at whatever value it already held.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim readystate As Client.Plugin.Base.AssignedUnit.ReadyState
            readystate = My.Component.PreInit.initAU(Me.Resources)
            If readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return readystate
            End If

            readystate = My.Component.PreInit.IsValidApplication
            If readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return readystate
            End If

            readystate = My.Component.PreInit.IsDialogBoxClosed
            If readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return readystate
            End If

            My.Component.PreInit.SaveRegistryValues(userParameters)

            readystate = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return readystate
            End If

            readystate = My.Component.PreInit.isCorrectAccount
            If readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return readystate
            End If

            My.Component.PreInit.SaveParamUser(userParameters)
            ' Copies the current ConfirmAddress value into userParameters before this unit changes
            ' it; findContact later overwrites it with 0 and restoreRegistryKey in TestComplete
            ' puts it back.
            saveRegistryKey()
            ' The Inbox is shown maximized before FinalTasks, so the exercise starts outside
            ' Contacts; Test later requires the explorer to show Contacts or one of its
            ' subfolders.
            common.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)

            readystate = My.Component.PreInit.FinalTasks()
            If readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readystate
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim e As WindowsApplicationException
            e = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = AU7x6115.enuExceptionNumber.AU7x6115_PreInit_Error
            Trace.TraceError("Error : " + e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Control reaches the base implementation only after every step returned OK, and its
        ' ReadyState becomes the phase result.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objectParam As Client.Plugin.Base.Component.FileInfos
        Dim destParam As Client.Plugin.Base.Component.FolderInfos
        Dim srcParam As Client.Plugin.Base.Component.FolderInfos
        Dim srcFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            Dim ready As Client.Plugin.Base.AssignedUnit.ReadyState
            ready = My.Component.Init.CommonTasks
            If ready.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return ready
            End If

            destParam = New Client.Plugin.Base.Component.FolderInfos()
            destParam.SourceFolder = Me.Paths.SourceFilePath
            destParam.DestinationFolder = Me.Paths.Workingfolder
            ' Reads ActiveExplorer.CurrentFolder directly; if no explorer is active this access
            ' fails, and the generic catch below turns it into an Init error.
            common.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim result As WindowsApplicationException
            result = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            result.ErrorNumber = AU7x6115.enuExceptionNumber.AU7x6115_Init_Error
            Trace.TraceError("Error : " + result.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw result
        Finally
            destParam = Nothing
            objectParam = Nothing
            srcParam = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim readystate As Client.Plugin.Base.AssignedUnit.ReadyState
            readystate = My.Component.InitComplete.CommonTasks
            If readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readystate
            End If
            ' dateInit is stamped before deleteContacts runs; only contacts whose CreationTime is
            ' later than this moment are treated as new by getListOfNewContact.
            dateInit = Now
            ' Exceptions inside deleteContacts are swallowed there, so this phase goes on to
            ' FinalTasks even if some deletions fail.
            deleteContacts()
            readystate = My.Component.InitComplete.FinalTasks
            If readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readystate
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim e As WindowsApplicationException
            e = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = AU7x6115.enuExceptionNumber.AU7x6115_InitComplete_Error
            Trace.TraceError("Error : " + e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw e
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim srcFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim readystate As Client.Plugin.Base.AssignedUnit.ReadyState
            readystate = My.Component.PreTest.CommonTasks
            If readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return readystate
            End If
            ' The explorer check comes before Activate, so the application is activated only when
            ' hasExplorer reports OK.
            readystate = My.Component.PreTest.hasExplorer
            If readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return readystate
            End If
            My.Component.ApplicationManager.Activate(False)
            readystate = My.Component.PreTest.FinalTasks
            If readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim e As WindowsApplicationException
            e = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = AU7x6115.enuExceptionNumber.AU7x6115_PreTest_Error
            Trace.TraceError("Error : " + e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw e
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades into result, which is reset to a fresh object first so no earlier score survives. The
    ''' checks run in order: the current folder must be Contacts or below it (message A), at least
    ''' one new contact must exist (B), and one of them must pass findContact (C); passing all three
    ''' gives 100 with HtmlWellDone. Every graded outcome returns an OK ReadyState, so only
    ''' exceptions end the method otherwise.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim srcFolder As MAPIFolder = Nothing
        Dim ctc As ContactItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        Try
            srcFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts)
            If My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder IsNot Nothing Then
                ' The folder check is a case-insensitive match on FolderPath: the Contacts folder
                ' \\x\Contacts or a subfolder such as \\x\Contacts\Sub passes, \\x\Contacts2 does not.
                If Not (My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.FolderPath.ToLower = srcFolder.FolderPath.ToLower OrElse My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.FolderPath.ToLower.StartsWith(srcFolder.FolderPath.ToLower + "\")) Then
                    result.Score = 0
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
                End If
            Else
                ' No current folder is graded the same as a wrong folder and gets the same
                ' Html_Response_A message.
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' The list includes items open in inspectors as well as stored contacts from Contacts
            ' and its direct subfolders, all created after dateInit.
            listContact = getListOfNewContact()

            If listContact.Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Brings the first new contact with an open inspector to the front before grading;
            ' this has no effect on the score.
            ctc = listContact.Find(AddressOf inspectorOpenened)
            If ctc IsNot Nothing Then ctc.GetInspector.Activate()
            ' List.Find returns the first contact for which findContact is True and stops there,
            ' so contacts after a match are not examined. findContact also saves each contact it
            ' examines, so edits pending in an open inspector are written before its fields are
            ' read.
            ctc = listContact.Find(AddressOf findContact)
            If ctc Is Nothing Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' The contact that passed has its inspector activated if one is open.
            If common.isInspectorOpened(ctc.GetInspector) Then
                ctc.GetInspector.Activate()
            End If
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim e As WindowsApplicationException
            e = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = AU7x6115.enuExceptionNumber.AU7x6115_Test_Error
            Trace.TraceError("Error : " + e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw e
        Finally
            srcFolder = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
    End Function

    ''' <summary>
    ''' Undoes the exercise: restores the user's parameters and registry values, closes inspectors
    ''' showing new contacts without saving, and deletes every contact created after dateInit.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim srcFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim readystate As Client.Plugin.Base.AssignedUnit.ReadyState
            readystate = My.Component.TestComplete.CommonTasks
            ' When CommonTasks is not OK, the saved registry values are restored before returning,
            ' unless the state is ShowDialogAndWaitForManualAction; in that case nothing is
            ' restored.
            If readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                If readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return readystate
            End If
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Relies on saveRegistryKey having run in PreInit: it writes back the saved
            ' ConfirmAddress value, or deletes the value when the saved field is -1.
            restoreRegistryKey()

            srcFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts)
            listContact = getListOfNewContact()
            ' Inspectors are walked from Count down to 1 because closing one can remove it from
            ' the 1-based collection. Walking upward, closing number 2 of three would shift number
            ' 3 into index 2 and the loop would then skip it.
            For inspectorIndex As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                Dim openInspector As Object = My.Component.ApplicationManager.Application.Inspectors(inspectorIndex)
                If TypeOf openInspector.CurrentItem Is ContactItem Then
                    ' currentContact receives the open item so that equalItem, called through
                    ' Exists, compares each list entry against it by CreationTime.
                    currentContact = openInspector.CurrentItem
                    If listContact.Exists(AddressOf equalItem) Then
                        ' olDiscard closes the inspector without saving or prompting, so the item
                        ' is not written back before it is deleted below.
                        openInspector.Close(OlInspectorClose.olDiscard)
                    End If
                End If
            Next

            'supprime les contacts créés durant les tests
            For x As Integer = listContact.Count - 1 To 0 Step -1
                ' Any inspector still open on a new contact is closed without saving before that
                ' contact is deleted.
                If common.isInspectorOpened(listContact(x).GetInspector) Then listContact(x).GetInspector.Close(OlInspectorClose.olDiscard)
                ' The list is walked from the end. Each deletion gets a distinct name from its
                ' index, for example JALRALORContact2.
                jalralorManager.deleteCompleteItem(listContact(x), "JALRALORContact" + x.ToString)
            Next

            ' RestoreRegistryValues runs only after restoreRegistryKey and the deletions, and
            ' FinalTasks then receives Paths.
            My.Component.TestComplete.RestoreRegistryValues(userParameters)
            My.Component.TestComplete.FinalTasks(Me.Paths)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim e As WindowsApplicationException
            e = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = AU7x6115.enuExceptionNumber.AU7x6115_TestComplete_Error
            Trace.TraceError("Error : " + e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e
        Finally
            srcFolder = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function


    ' Ajoute dans la liste les contacts créés durant l'analyse
    Private Function getListOfNewContact() As List(Of ContactItem)

        ' Builds a fresh list in three passes: contacts open in inspectors, items directly in the
        ' default Contacts folder, then items in each direct subfolder; deeper subfolders are not
        ' searched. A contact joins only if its CreationTime is later than dateInit. This local
        ' hides the field of the same name, so the field stays unchanged until a caller assigns
        ' the result.
        Dim listContact As New List(Of ContactItem)
        Dim indentifiedContact As ContactItem = Nothing
        Dim srcFolder As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "getListOfNewContact")

        Try
            For Each openInspector As Object In My.Component.ApplicationManager.Application.Inspectors
                If TypeOf openInspector.CurrentItem Is ContactItem Then
                    indentifiedContact = openInspector.CurrentItem
                    ' Items from inspectors are added without the Exists check that the folder
                    ' passes below use.
                    If indentifiedContact.CreationTime > dateInit Then listContact.Add(openInspector.CurrentItem)
                End If
            Next
            srcFolder = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts)
            '----- Files les items
            For Each itemObject In srcFolder.Items
                If TypeOf itemObject Is ContactItem Then
                    ' Duplicates are detected by CreationTime alone: an item already taken from an
                    ' inspector is skipped, and so is any other contact with exactly the same
                    ' CreationTime. The item goes into the field rather than a local because
                    ' equalItem reads currentContact.
                    currentContact = itemObject
                    If Not listContact.Exists(AddressOf equalItem) Then
                        If currentContact.CreationTime > dateInit Then listContact.Add(currentContact)
                    End If
                End If
            Next
            '------ Files les folders
            For Each srcSubFolder In srcFolder.Folders
                ' Only one level of subfolders is visited, using the same duplicate and
                ' CreationTime rules as the top folder.
                For Each itemObject In srcSubFolder.Items
                    If TypeOf itemObject Is ContactItem Then
                        currentContact = itemObject
                        If Not listContact.Exists(AddressOf equalItem) Then
                            If currentContact.CreationTime > dateInit Then listContact.Add(currentContact)
                        End If
                    End If
                Next
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewContact")
            Throw
        Catch ex As Exception
            Dim e As WindowsApplicationException
            e = New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewContact de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = AU7x6115.enuExceptionNumber.AU7x6115_getListOfNewContact_Error
            Trace.TraceError("Error : " + e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewContact")
            Throw e
        Finally
            srcFolder = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewContact")
        Return listContact
    End Function

    ''' <summary>
    ''' Predicate for List.Find that decides whether a contact carries the expected business
    ''' address. Before reading any field, it writes DWORD 0 to ConfirmAddress under the Outlook
    ''' 15.0 Contact key, if that key exists, and then saves the item, so every call changes the
    ''' registry and the mailbox. A contact with no BusinessAddress, or with no street or no city,
    ''' fails.
    ''' </summary>
    Private Function findContact(ByVal item As ContactItem) As Boolean

        Dim reg As RegistryKey = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "findContact")
        reg = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Outlook\Contact", True)
        If Not reg Is Nothing Then
            reg.SetValue("ConfirmAddress", 0, RegistryValueKind.DWord)
            reg.Close()
        End If

        item.Save()
        '----Verifie si l'adresse existe
        If item.BusinessAddress IsNot Nothing Then
            '----Verifie seulement si la address est entrée 
            If (item.BusinessAddressStreet Is Nothing) Or (item.BusinessAddressCity Is Nothing) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "findContact")
                Return False
            End If

            ' Under the culture whose LCID equals var_LCID a postal code is required. Returning
            ' here also guarantees the postal code is not Nothing when ToLower is called on it in
            ' that culture's branch, since And there does not short-circuit.
            If (item.BusinessAddressPostalCode Is Nothing) And (Globalization.CultureInfo.CurrentCulture.LCID = CInt(My.Component.Resources.AuResources.GetStringValue("var_LCID"))) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "findContact")
                Return False
            End If

            '-----Cherche d'abord l'adresse aprés le code postal dans le ficheir Frames_FR.vbs. Si la valeur n'est pas trouvée, 
            '      Cherche l'adresse avant le code 
            If Globalization.CultureInfo.CurrentCulture.LCID = CInt(My.Component.Resources.AuResources.GetStringValue("var_LCID")) Then
                ' In the var_LCID culture all three fields must equal their resource values,
                ' ignoring case; for example, an expected city Town accepts TOWN.
                If item.BusinessAddressStreet.ToLower = My.Component.Resources.AuResources.GetStringValue("contact-9_property_address").ToLower And _
                    item.BusinessAddressCity.ToLower = My.Component.Resources.AuResources.GetStringValue("contact-9_property_city").ToLower And _
                    item.BusinessAddressPostalCode.ToLower = My.Component.Resources.AuResources.GetStringValue("contact-9_property_zipcode").ToLower Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "findContact")
                    Return True
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "findContact")
                    Return False
                End If
            Else
                ' In other cultures three alternatives are accepted. zipcode is 1 when street,
                ' city and postal code each match separately; AndAlso keeps ToLower off a Nothing
                ' postal code.
                Dim zipcode As Integer
                Dim joinedZipcodeCity As Integer
                '-----Extrait le code postal sans la ville
                If item.BusinessAddressPostalCode IsNot Nothing AndAlso (item.BusinessAddressStreet.ToLower = My.Component.Resources.AuResources.GetStringValue("contact-9_property_address").ToLower And _
                    item.BusinessAddressCity.ToLower = My.Component.Resources.AuResources.GetStringValue("contact-9_property_city").ToLower And _
                    item.BusinessAddressPostalCode.ToLower = My.Component.Resources.AuResources.GetStringValue("contact-9_property_zipcode").ToLower) Then
                    zipcode = 1
                Else
                    zipcode = 0
                End If

                ' joinedZipcodeCity compares the postal code and city joined with a space against
                ' the expected pair joined the same way. With expected values 12345 and Town, a
                ' postal code 12345 and a city Town give 12345 town on both sides.
                If item.BusinessAddressPostalCode IsNot Nothing AndAlso (item.BusinessAddressStreet.ToLower = My.Component.Resources.AuResources.GetStringValue("contact-9_property_address").ToLower And _
                    item.BusinessAddressPostalCode.ToLower + " " + item.BusinessAddressCity.ToLower = My.Component.Resources.AuResources.GetStringValue("contact-9_property_zipcode").ToLower + " " + My.Component.Resources.AuResources.GetStringValue("contact-9_property_city").ToLower) Then
                    joinedZipcodeCity = 1
                Else
                    joinedZipcodeCity = 0
                End If

                ' zipcode and joinedZipcodeCity are 0/1 flags joined to a Boolean with Or. A nonzero result
                ' counts as True. The third alternative accepts the whole "postal code, space,
                ' city" text typed into the city field, but only when the postal code is empty.
                ' For example, with expected values 12345 and Town, a city field of "12345 Town"
                ' and no postal code passes.
                If (zipcode Or joinedZipcodeCity Or (item.BusinessAddressStreet.ToLower = My.Component.Resources.AuResources.GetStringValue("contact-9_property_address").ToLower And _
                    item.BusinessAddressCity.ToLower = My.Component.Resources.AuResources.GetStringValue("contact-9_property_zipcode").ToLower + " " + My.Component.Resources.AuResources.GetStringValue("contact-9_property_city").ToLower) And _
                    (String.IsNullOrEmpty(item.BusinessAddressPostalCode))) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "findContact")
                    Return True
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "findContact")
                    Return False
                End If
            End If
        End If
        ' Reached only when BusinessAddress is Nothing.
        TraceHelp.FinTrace(Me.GetType.ToString, "findContact")
        Return False
    End Function

    ''' <summary>
    ''' Match rule for the Find and Exists calls: two contacts are the same when their CreationTime
    ''' values are equal. It reads the currentContact field, so callers set that field first.
    ''' </summary>
    Private Function equalItem(ByVal item As ContactItem) As Boolean
        If item.CreationTime = currentContact.CreationTime Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Predicate for List.Find in Test that picks the first contact whose inspector
    ''' common.isInspectorOpened reports as open.
    ''' </summary>
    Private Function inspectorOpenened(ByVal item As ContactItem) As Boolean
        If common.isInspectorOpened(item.GetInspector) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Copies ConfirmAddress from the Outlook 15.0 Contact key into userParameters.confirmAddress.
    ''' If the key or the value is absent, nothing is assigned, and restoreRegistryKey later acts on
    ''' the field's existing value; -1 there leads to deletion rather than a write.
    ''' </summary>
    Private Sub saveRegistryKey()
        Dim reg As RegistryKey = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "saveRegistryKey")
        reg = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Outlook\Contact", True)
        If reg IsNot Nothing Then
            If reg.GetValue("ConfirmAddress") IsNot Nothing Then
                userParameters.confirmAddress = reg.GetValue("ConfirmAddress")
            End If
            reg.Close()
        End If
        TraceHelp.FinTrace(Me.GetType.ToString, "saveRegistryKey")
    End Sub

    ''' <summary>
    ''' Returns ConfirmAddress to the state recorded by saveRegistryKey. A recorded value other than
    ''' -1 is written as a DWORD. A recorded -1 means there is nothing to restore, so any
    ''' ConfirmAddress present, such as the 0 written by findContact, is deleted.
    ''' </summary>
    Private Sub restoreRegistryKey()
        Dim reg As RegistryKey = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "restoreRegistryKey")
        If userParameters.confirmAddress <> -1 Then
            reg = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Outlook\Contact", True)
            If reg Is Nothing Then
                ' The key is created when missing; the handle CreateSubKey returns is closed at
                ' once and the key is reopened writable for SetValue.
                Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\15.0\Outlook\Contact").Close()
                reg = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Outlook\Contact", True)
            End If
            reg.SetValue("ConfirmAddress", userParameters.confirmAddress, RegistryValueKind.DWord)
            reg.Close()
        Else
            reg = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Outlook\Contact", True)
            If reg IsNot Nothing Then
                If reg.GetValue("ConfirmAddress") IsNot Nothing Then
                    reg.DeleteValue("ConfirmAddress")
                End If
                reg.Close()
            End If
        End If
        TraceHelp.FinTrace(Me.GetType.ToString, "restoreRegistryKey")
    End Sub

    '------Try pour que si la suppresion échoue dans un dossier la rectification se continue 
    '------supression le contact "John Barlow" ou "Barlow John" créés durant l'analyse. Cela concerne le ficher Contacts Default de Microsoft
    Private Sub deleteContacts()
        Dim itemJB As Items
        Dim subItemJB As Items
        Try
            ' Restrict keeps only contacts whose FullName is exactly John Barlow or Barlow John,
            ' covering both name orders.
            itemJB = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts).Items.Restrict("[FullName]='John Barlow' OR [FullName]='Barlow John'")
            ' Items is 1-based and the loop runs from Count down to 1, so if a deletion shrinks
            ' the restricted collection, the indexes still to be visited point at items not yet
            ' deleted. Each deletion gets a name built from its index, for example
            ' JALRALORDelContact3.
            For y As Integer = itemJB.Count To 1 Step -1
                jalralorManager.deleteCompleteItem(itemJB.Item(y), "JALRALORDelContact" + y.ToString)
            Next
            ' Only direct subfolders of the default Contacts folder are cleaned, using their own
            ' name prefix.
            For Each subfolder As MAPIFolder In My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts).Folders
                subItemJB = subfolder.Items.Restrict("[FullName]='John Barlow' OR [FullName]='Barlow John'")
                For z As Integer = subItemJB.Count To 1 Step -1
                    jalralorManager.deleteCompleteItem(subItemJB.Item(z), "JALRALORDelSubContact" + z.ToString)
                Next
            Next
        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' One error number per phase, consecutive from 42506551. Each catch block that wraps an
    ''' exception other than WindowsApplicationException sets the number for its own method.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x6115_PreInit_Error = 42506551
        AU7x6115_Init_Error = 42506552
        AU7x6115_InitComplete_Error = 42506553
        AU7x6115_PreTest_Error = 42506554
        AU7x6115_Test_Error = 42506555
        AU7x6115_TestComplete_Error = 42506556
        AU7x6115_getListOfNewContact_Error = 42506557
    End Enum
End Class
