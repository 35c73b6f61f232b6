Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports System.Globalization

''' <summary>
''' Exercise unit in which the learner creates a business contact. Order of phases: PreInit
''' saves settings, InitComplete sets the time baseline and removes earlier exercise contacts,
''' Test scores the contact, and TestComplete deletes the new contacts and restores settings.
''' </summary>
Friend Class AU7x8116
    Inherits AssignedUnitModel

#Region "Attributes"

    Private userParameters As New UserParameters
    Private jalralorManager As New JalralorFolderManager
    Private commonTool As New Tools.Common
    Private dialogBoxTool As New DialogBox
    Private listContact As New List(Of ContactItem)
    ''' <summary>
    ''' Baseline for "new" contacts: only items with a CreationTime strictly later than this
    ''' value are collected. It is set in InitComplete, before earlier exercise contacts are
    ''' deleted.
    ''' </summary>
    Private dateInit As DateTime
    ''' <summary>
    ''' Used as the comparison target for the equalItem predicate, since List.Exists passes only
    ''' the item. Every caller sets it immediately before the predicate runs.
    ''' </summary>
    Private currentContact As ContactItem
    Private Registry As New Registry
#End Region

#Region "Constructors"

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' This shadows the base Paths with the Outlook-specific type. CType throws
    ''' InvalidCastException if the base holds a Paths of another type.
    ''' </summary>
    Protected Overloads Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths
        Get
            Return CType(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    '''     PreInit method is used by the Core in order
    '''     to check and setup needed information.<br/>
    '''     AssignedUnit can be set to <c>Ready</c>, <c>NotReady</c>, <c>ReadOnly</c> and <c>Error</c>
    ''' </summary>
    ''' <returns>The <type>AssignedUnit.ReadyState</type></returns>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'START TRACE
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim aus As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Checks run in order and stop at the first state that is not Ready. Registry values
        ' are saved only after the resource, application and dialog box checks pass, so an
        ' early return leaves nothing to restore.
        Try
            'VERIFY RESOURCES ARE OK
            aus = My.Component.PreInit.initAU(Resources)
            If aus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return aus

            'VERIFY THE APPLICATION IS VALID
            aus = My.Component.PreInit.IsValidApplication
            If aus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return aus

            'VERIFY IF DIALOGBOX IS CLOSED
            aus = My.Component.PreInit.IsDialogBoxClosed
            If aus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return aus

            '1-SAVE REGISTRY VALUES
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'CHECK COMMON TASKS
            aus = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Me.Paths)
            If aus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return aus

            'VERIFY WINDOWS ACCOUNT
            aus = My.Component.PreInit.isCorrectAccount
            If aus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return aus

            'SAVE USER PARAMETERS
            My.Component.PreInit.SaveParamUser(userParameters)
            Registry.saveConfirmContactKey(userParameters)

            'DISPLAY THE EXPLORER
            commonTool.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)

            '5 - FINAL TASKS 
            aus = My.Component.PreInit.FinalTasks
            If aus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return aus
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch Exception As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, Exception)
            wae.ErrorNumber = enuExceptionNumber.AU7x8116_PreInit_Error
            Trace.TraceError("Error : " + wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae

        End Try

        'END TRACE
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit is reached only when every step above returned Ready.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    '''     Init method is used by the Core in order
    '''     to perform some treatments might be useful for the AssignedUnit.<br/>
    '''     AssignedUnit can be set to <c>Ready</c>, <c>NotReady</c>, <c>ReadOnly</c> and <c>Error</c>
    ''' </summary>
    ''' <returns>The <type>AssignedUnit.ReadyState</type></returns>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'START TRACE
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            'VERIFY COMMON TASKS
            Dim aus As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks()
            If aus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return aus
            End If

            Dim foldersInfos As New Client.Plugin.Base.Component.FolderInfos
            foldersInfos.SourceFolder = Paths.SourceFilePath
            foldersInfos.DestinationFolder = Paths.Workingfolder
            commonTool.displayFolder(My.Component.ApplicationManager.Application().ActiveExplorer.CurrentFolder)
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch Exception As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, Exception)
            wae.ErrorNumber = enuExceptionNumber.AU7x8116_Init_Error
            Trace.TraceError("Error : " + wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae

        Finally

        End Try

        'END TRACE
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base Init is reached only when the common tasks are Ready. Failures in
        ' FinalTasks surface only as exceptions.
        Return MyBase.Init()

    End Function

    ''' <summary>
    '''     InitComplete method is used by the Core in order
    '''     to perform in some treatments at the end of the initialization.<br/>
    '''     AssignedUnit can be set to <c>Ready</c>, <c>NotReady</c>, <c>ReadOnly</c> and <c>Error</c>
    ''' </summary>
    ''' <returns>The <type>AssignedUnit.ReadyState</type></returns>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'START TRACE
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            'VERIFY COMMON TASKS
            Dim aus As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks
            If aus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return aus
            End If

            '1 - GET THE TIME WHEN THE TEST IS STARTS
            dateInit = Now
            '2 - DELETE INITIAL CONTACTS
            deleteContacts()
            '3 - FINAL TASKS
            aus = My.Component.InitComplete.FinalTasks(True)
            If aus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return aus
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch Exception As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, Exception)
            wae.ErrorNumber = enuExceptionNumber.AU7x8116_InitComplete_Error
            Trace.TraceError("Error : " + wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae

        End Try

        'END TRACE
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    '''     PreTest method is used by the Core in order to run
    '''     the exercise, all needed informations should be checked and setup in
    '''     this method.<br/>
    '''     This method is called before the user runs the exercise.<br/>
    '''     AssignedUnit can be set to <c>Ready</c>, <c>NotReady</c>, <c>ReadOnly</c> and <c>Error</c>
    ''' </summary>
    ''' <returns>The <type>AssignedUnit.ReadyState</type></returns>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'START TRACE
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'VERIFY COMMON TASKS
            Dim aus As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks
            If aus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return aus

            'VERIFY ACTIVE EXPLORER
            aus = My.Component.PreTest.hasExplorer
            If aus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return aus

            'ACTIVATE THE APPLICATION
            My.Component.ApplicationManager.Activate(False)

            'FINAL TASKS
            aus = My.Component.PreTest.FinalTasks
            If aus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return aus
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch Exception As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, Exception)
            wae.ErrorNumber = enuExceptionNumber.AU7x8116_PreTest_Error
            Trace.TraceError("Error : " + wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae

        End Try

        'END TRACE
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    '''     Test method is used by the Core in order to run
    '''     the exercise.<br/>
    '''     A score should be set by this Method, depending 
    '''     on the exercise's response, and a <c>return</c> or 
    '''     not is expected to indicates if the user has reached 
    '''     his target or not.
    ''' </summary>
    ''' <returns>The <type>AssignedUnit.ReadyState</type></returns>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        'DECLARATION
        Dim defaultContactsFolder As MAPIFolder = Nothing
        Dim jalralorContact As ContactItem = Nothing

        'START TRACE
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        'INSTANCE OF RESULT
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Try

            'CHECK IF THE CURRENT FOLDER IS THE CONTACT FOLDER
            defaultContactsFolder = My.Component.ApplicationManager.Application().GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts)
            ' The learner must be in the default Contacts folder or one of its subfolders. The
            ' folder path is compared case-insensitively; a sibling whose name only begins with the
            ' Contacts name fails. A missing current folder scores 0 with the same message.
            If Not My.Component.ApplicationManager.Application().ActiveExplorer.CurrentFolder Is Nothing Then
                If (My.Component.ApplicationManager.Application().ActiveExplorer.CurrentFolder.FolderPath.ToLower = defaultContactsFolder.FolderPath.ToLower OrElse My.Component.ApplicationManager.Application().ActiveExplorer.CurrentFolder.FolderPath.ToLower.StartsWith(defaultContactsFolder.FolderPath.ToLower + "\")) = False Then
                    ' Each failed check still returns Ready. Ready only means the test ran;
                    ' the result is carried by Score (0 or 100) and by the message key (SRF,
                    ' A, B or C).
                    result.Score = 0
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Else
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'GET THE LIST OF NEW CONTACT
            listContact = getListOfNewContact()
            If listContact.Count = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'FIND INSPECTOR OPENED
            jalralorContact = listContact.Find(AddressOf inspectorOpenened)
            If Not jalralorContact Is Nothing Then jalralorContact.GetInspector.Activate()

            'SAVE THE CONTACT
            listContact.ForEach(AddressOf saveContact)

            'VERIFY THE NAME CONTACT  -> B
            jalralorContact = listContact.Find(AddressOf findNameContact)
            If jalralorContact Is Nothing Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'VERIFY ADDRESS CONTACT  -> C
            jalralorContact = listContact.Find(AddressOf findAddressContact)
            If jalralorContact Is Nothing Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If commonTool.isInspectorOpened(jalralorContact.GetInspector) Then jalralorContact.GetInspector.Activate()

            'SET THE SCORE AND MESSAGE
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch Exception As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, Exception)
            wae.ErrorNumber = enuExceptionNumber.AU7x8116_Test_Error
            Trace.TraceError("Error : " + wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae

        Finally
            defaultContactsFolder = Nothing
        End Try

        'END TRACE
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
    ''' <summary>
    '''     TestComplete method is used by the Core in order to run
    '''     all the exercise, all treatments will be done here like, closing,
    '''     removing, saving .. etc, of course coming from the <c>Test()</c> method.
    ''' </summary>
    ''' <returns>The <type>AssignedUnit.ReadyState</type></returns>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'START TRACE
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'VERIFY COMMON TASKS
            Dim aus As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()

            ' If common checks fail, contacts are not deleted. Registry values are still
            ' restored unless the state is ReadOnly.
            If aus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If aus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If

                Return aus

            End If

            'ROLLBACK USER PARAMETERS
            My.Component.TestComplete.RestoreParamUser(userParameters)
            Registry.restoreConfirmContactKey(userParameters)

            'DELETE CONTACTS
            Dim defaultContactsFolder As MAPIFolder = My.Component.ApplicationManager.Application().GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts)
            ' The list is rebuilt here rather than reused from Test, so contacts created after
            ' scoring are also removed.
            listContact = getListOfNewContact()

            ' Open inspectors showing a new contact are closed with olDiscard, so unsaved
            ' edits are dropped and no save prompt appears.
            For inspectorIndex As Integer = My.Component.ApplicationManager.Application.Inspectors.Count To 1 Step -1
                Dim ins As Object = My.Component.ApplicationManager.Application.Inspectors(inspectorIndex)
                If TypeOf ins.CurrentItem Is ContactItem Then
                    currentContact = ins.CurrentItem
                    If listContact.Exists(AddressOf equalItem) Then ins.Close(OlInspectorClose.olDiscard)
                End If
            Next

            ' The list is walked from the end. The index forms part of the key passed to
            ' deleteCompleteItem, for example "JALRALORContact0" for the first contact.
            For i As Integer = listContact.Count - 1 To 0 Step -1

                If commonTool.isInspectorOpened(listContact(i).GetInspector) Then listContact(i).GetInspector.Close(OlInspectorClose.olDiscard)

                jalralorManager.deleteCompleteItem(listContact(i), "JALRALORContact" + i.ToString)

            Next

            'ROLLBACK REGISTRY
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            '4 - FINAL TASKS
            aus = My.Component.TestComplete.FinalTasks(Paths)

            If aus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return aus
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch Exception As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, Exception)
            wae.ErrorNumber = enuExceptionNumber.AU7x8116_TestComplete_Error
            Trace.TraceError("Error : " + wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae

        Finally

        End Try

        'END TRACE
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Private methods"
    ''' <summary>
    ''' This method allows to get the list of new contact 
    ''' </summary>
    ''' <returns>The list of new contact</returns>
    ''' <remarks></remarks>
    Private Function getListOfNewContact() As List(Of ContactItem)

        'DECLARATION
        Dim contactList As New List(Of ContactItem)
        Dim defaultContactsFolder As MAPIFolder = Nothing

        'TRACE
        TraceHelp.DebutTrace(Me.GetType.ToString, "getListOfNewContact")

        Try
            'CHECK IF THE CONTACT IS OPEN IN OUTLOOK
            For Each insp As Object In My.Component.ApplicationManager.Application.Inspectors
                If TypeOf insp.CurrentItem Is ContactItem Then
                    If CType(insp.CurrentItem, ContactItem).CreationTime > dateInit Then
                        contactList.Add(insp.CurrentItem)
                    End If
                End If
            Next

            'CHECK IF THE CONTACT IS IN A FOLDER
            defaultContactsFolder = My.Component.ApplicationManager.Application().GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts)
            ' Folder items are added only if no contact with the same creation time is already
            ' listed. This stops a contact that is both open and stored from being counted
            ' twice.
            For Each contact As Object In defaultContactsFolder.Items
                If TypeOf contact Is ContactItem Then
                    currentContact = CType(contact, ContactItem)
                    If Not contactList.Exists(AddressOf equalItem) Then
                        If currentContact.CreationTime > dateInit Then
                            contactList.Add(currentContact)
                        End If
                    End If
                End If
            Next
            'CHECK IF THE CONTACT IS IN A SUBFOLDER
            For Each folder In defaultContactsFolder.Folders

                For Each contact In folder.Items
                    If TypeOf contact Is ContactItem Then
                        currentContact = CType(contact, ContactItem)
                        If Not contactList.Exists(AddressOf equalItem) Then
                            If currentContact.CreationTime > dateInit Then
                                contactList.Add(currentContact)
                            End If
                        End If
                    End If
                Next
            Next

        Catch ex As WindowsApplicationException

            'ERROR MANAGEMENT 

            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewContact")
            Throw

        Catch Exception As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du getListOfNewContact de la classe : " + Me.GetType.ToString, Exception)
            wae.ErrorNumber = enuExceptionNumber.AU7x8116_getListOfNewContact_Error
            Trace.TraceError("Error : " + wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewContact")
            Throw wae

        Finally
            defaultContactsFolder = Nothing
        End Try

        'TRACE FIN
        TraceHelp.FinTrace(Me.GetType.ToString, "getListOfNewContact")
        Return contactList

    End Function
    ''' <summary>
    ''' This method allows to save the contact
    ''' </summary>
    ''' <param name="item">The item contact</param>
    ''' <remarks></remarks>
    Private Sub saveContact(ByVal item As ContactItem)

        'VERIFY
        Registry.verifyContact()

        'SAVE CONTACT
        item.Save()
    End Sub
    ''' <summary>
    ''' This method allows to get the contact has an address
    ''' </summary>
    ''' <param name="item">The item contact</param>
    ''' <returns>True if the contact has an address</returns>
    ''' <remarks></remarks>
    Private Function findAddressContact(ByVal item As ContactItem) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "findAddressContact")

        If item.BusinessAddress Is Nothing Then
            TraceHelp.FinTrace(Me.GetType.ToString, "findAddressContact")
            Return False
        ElseIf item.BusinessAddressStreet Is Nothing Or item.BusinessAddressCity Is Nothing Then
            TraceHelp.FinTrace(Me.GetType.ToString, "findAddressContact")
            Return False
        ElseIf item.BusinessAddressPostalCode Is Nothing And CultureInfo.CurrentCulture.LCID = CInt(My.Component.Resources.AuResources.GetStringValue("var_LCID")) Then
            TraceHelp.FinTrace(Me.GetType.ToString, "findAddressContact")
            Return False
        ElseIf CultureInfo.CurrentCulture.LCID = CInt(My.Component.Resources.AuResources.GetStringValue("var_LCID")) Then
            'french version
            If item.BusinessAddressStreet.ToLower = My.Component.Resources.AuResources.GetStringValue("contact-9_property_address").ToLower And _
               item.BusinessAddressCity.ToLower = My.Component.Resources.AuResources.GetStringValue("contact-9_property_city").ToLower And _
               item.BusinessAddressPostalCode.ToLower = My.Component.Resources.AuResources.GetStringValue("contact-9_property_zipcode").ToLower Then
                TraceHelp.FinTrace(Me.GetType.ToString, "findAddressContact")
                Return True
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "findAddressContact")
                Return False
            End If
        Else
            ' For other cultures, three layouts are accepted. First, street, city and postal
            ' code in their own fields. Second, the same values compared as "postal city".
            ' Third, no postal code, with the city field holding "postal city". For example,
            ' with postal code P and city C, a city field of "p c" and an empty postal code
            ' matches.
            If (item.BusinessAddressPostalCode IsNot Nothing AndAlso (item.BusinessAddressStreet.ToLower = My.Component.Resources.AuResources.GetStringValue("contact-9_property_address").ToLower And _
               item.BusinessAddressCity.ToLower = My.Component.Resources.AuResources.GetStringValue("contact-9_property_city").ToLower And _
               item.BusinessAddressPostalCode.ToLower = My.Component.Resources.AuResources.GetStringValue("contact-9_property_zipcode").ToLower)) Or _
               (item.BusinessAddressPostalCode IsNot Nothing AndAlso (item.BusinessAddressStreet.ToLower = My.Component.Resources.AuResources.GetStringValue("contact-9_property_address").ToLower And _
               item.BusinessAddressPostalCode.ToLower + " " + item.BusinessAddressCity.ToLower = My.Component.Resources.AuResources.GetStringValue("contact-9_property_zipcode").ToLower + " " + My.Component.Resources.AuResources.GetStringValue("contact-9_property_city").ToLower)) Or _
               item.BusinessAddressStreet.ToLower = My.Component.Resources.AuResources.GetStringValue("contact-9_property_address").ToLower And _
               item.BusinessAddressCity.ToLower = My.Component.Resources.AuResources.GetStringValue("contact-9_property_zipcode").ToLower + " " + My.Component.Resources.AuResources.GetStringValue("contact-9_property_city").ToLower And _
               String.IsNullOrEmpty(item.BusinessAddressPostalCode) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "findAddressContact")
                Return True
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "findAddressContact")
                Return False
            End If
        End If

    End Function
    ''' <summary>
    ''' This method allows to find the name of a contact
    ''' </summary>
    ''' <param name="item">The item contact</param>
    ''' <returns>True if the contact name is found</returns>
    ''' <remarks></remarks>
    Private Function findNameContact(ByVal item As ContactItem) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "findNameContact")

        ' The name check passes if either the first name or the last name is non-empty. Only a
        ' contact with both empty fails.
        If item.LastName = "" And item.FirstName = "" Then
            TraceHelp.FinTrace(Me.GetType.ToString, "findNameContact")
            Return False
        End If

        Return True

    End Function
    ''' <summary>
    ''' This method allows to verify if the contact is equal to currentItem
    ''' </summary>
    ''' <param name="item">The item contact</param>
    ''' <returns>True if the item is equal to currentItem</returns>
    ''' <remarks></remarks>
    Private Function equalItem(ByVal item As ContactItem) As Boolean
        ' Two items count as the same contact when their creation times are equal, so distinct
        ' contacts created at the same instant are treated as one. The comparison is against
        ' the currentContact field, so that field must be assigned right before any
        ' Exists(AddressOf equalItem) call.
        If item.CreationTime = currentContact.CreationTime Then Return True
        Return False
    End Function
    ''' <summary>
    ''' This method allows to check if the inspector is opened
    ''' </summary>
    ''' <param name="item">The item contact</param>
    ''' <returns>True if the inspector is opened</returns>
    ''' <remarks></remarks>
    Private Function inspectorOpenened(ByVal item As ContactItem) As Boolean
        If commonTool.isInspectorOpened(item.GetInspector) Then Return True
        Return False
    End Function

    Private Sub deleteContacts()
        Try
            ' The filter matches the full name in either order, "first last" or "last first".
            ' Removing both forms before the exercise starts keeps a leftover contact from an
            ' earlier run from being scored.
            Dim contactItems As Items = My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts).Items.Restrict("[FullName]='John Barlow' OR [FullName]='Barlow John'")
            ' Items is 1-based, and deleting shifts later indexes, so the loop runs from Count
            ' down to 1. For example, with 3 matches it deletes index 3, then 2, then 1.
            For i As Integer = contactItems.Count To 1 Step -1
                jalralorManager.deleteCompleteItem(contactItems(i), "JALRALORDelContact" + i.ToString)
            Next

            ' The same filter is applied to each direct subfolder, matching the folders that
            ' getListOfNewContact searches.
            For Each fold As Object In My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderContacts).Folders
                Dim subContactItems As Items = CType(fold, MAPIFolder).Items.Restrict("[FullName]='John Barlow' OR [FullName]='Barlow John'")
                For i As Integer = subContactItems.Count To 1 Step -1
                    jalralorManager.deleteCompleteItem(subContactItems(i), "JALRALORDelSubContact" + i.ToString)
                Next
            Next
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "enuExceptionNumber"

    ''' <summary>
    ''' Each phase, plus getListOfNewContact, has its own error number in the range 74541770 to
    ''' 74541776. This lets the ErrorNumber show where a failure occurred.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x8116_PreInit_Error = 74541771
        AU7x8116_Init_Error = 74541772
        AU7x8116_InitComplete_Error = 74541773
        AU7x8116_PreTest_Error = 74541774
        AU7x8116_Test_Error = 74541775
        AU7x8116_TestComplete_Error = 74541776
        AU7x8116_getListOfNewContact_Error = 74541770
    End Enum

#End Region

End Class
