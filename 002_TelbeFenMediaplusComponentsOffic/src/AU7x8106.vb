Imports System.Collections.Generic
Imports System.Text
Imports System.Runtime.InteropServices
Imports OutlookInterop = Microsoft.Office.Interop.Outlook
Imports WordInterop = Microsoft.Office.Interop.Word
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools

''' <summary>
''' Classe de l'unité d'affectation - 106
''' </summary>
''' <remarks></remarks>
Class AU7x8106
    Inherits AssignedUnitModel

#Region "Attributes"

    ''' <summary>
    ''' User parameters objet which has the user account parameters
    ''' </summary>
    ''' <remarks></remarks>
    Private userParams As New UserParameters
    ''' <summary>
    ''' Jalralor Folder Manager object
    ''' </summary>
    ''' <remarks></remarks>
    Private jalralorManager As New JalralorFolderManager
    ''' <summary>
    ''' Common functions object
    ''' </summary>
    ''' <remarks></remarks>
    Private commonTools As New Tools.Common
    ''' <summary>
    ''' DialogBox functions object
    ''' </summary>
    ''' <remarks></remarks>
    Private dialogBoxTools As New DialogBox
    ''' <summary>
    ''' Item ID
    ''' </summary>
    ''' <remarks></remarks>
    Private entryId As String = String.Empty
    ''' <summary>
    ''' List of the values from the old dictionaries 
    ''' </summary>
    ''' <remarks></remarks>
    Private registryOldDictionnaries As List(Of RegistryValue)
    ''' <summary>
    ''' List of the values from the new dictionaries 
    ''' </summary>
    ''' <remarks></remarks>
    Private registryNewDictionnaries As List(Of RegistryValue)
    ''' <summary>
    ''' Key path of the registry containing the path of the dictionairies  
    ''' </summary>
    ''' <remarks></remarks>
    Private Const CUSTOM_DICTIONARY As String = "Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries"

#End Region

#Region "Methods"
    ''' <summary>
    ''' Flag of the Assigned Unit class
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
    ''' <summary>
    ''' Paths property redefinition
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return MyBase.Paths
        End Get
        Set(value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#Region "Pre Init"

    ''' <summary>
    ''' In the Pre Init phase, the minimum actions to do are: 
    ''' - Remove the springboard 
    ''' - Check the Outlook version 
    ''' - Save the values from the registry 
    ''' - Display the Outlook inbox 
    ''' </summary>
    ''' <remarks>
    ''' ''' </remarks>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            Dim result As ReadyState

            'Initialization of the Assigned Unit
            result = My.Component.PreInit.initAU(Me.Resources)
            'Is Assigned Unit initialized
            If result.ReadyState <> EnuReadyState.Ok Then
                Return result
            End If

            'Is the application one of the installed applications 
            result = My.Component.PreInit.IsValidApplication()
            If result.ReadyState <> EnuReadyState.Ok Then
                Return result
            End If

            'Is the dialog box closed
            result = My.Component.PreInit.IsDialogBoxClosed()
            If result.ReadyState <> EnuReadyState.Ok Then
                Return result
            End If

            'Save registry values
            My.Component.PreInit.SaveRegistryValues(userParams)

            ' The registry values are saved before the common tasks run, so they capture the
            ' user's state before this unit changes anything.
            result = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If result.ReadyState <> EnuReadyState.Ok Then
                Return result
            End If

            result = My.Component.PreInit.isCorrectAccount()
            If result.ReadyState <> EnuReadyState.Ok Then
                Return result
            End If

            ' The user parameters are saved only after the account check has passed.
            ' TestComplete restores them.
            My.Component.PreInit.SaveParamUser(userParams)

            'Displaying the inbox     
            commonTools.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderInbox, OutlookInterop.OlWindowState.olMaximized)

            result = My.Component.PreInit.FinalTasks
            If result.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' WindowsApplicationException is rethrown unchanged. Any other exception is
            ' wrapped with this class's PreInit error number.
            Throw
        Catch ex As Exception
            Dim MyExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            MyExc.ErrorNumber = enuExceptionNumber.AU7x8106_PreInit_Error
            Trace.TraceError("Error : " & MyExc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

            Throw MyExc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' The base PreInit result is returned only when every step above reported READY. Any
        ' other state is returned as soon as it appears.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' In the Init phase, the only action is to select a given folder in the Outlook interface.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Try
            Dim result2 As ReadyState

            result2 = My.Component.Init.CommonTasks
            If result2.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Return result2
            End If

            Dim infos As New FolderInfos

            infos.SourceFolder = Paths.SourceFilePath
            infos.DestinationFolder = Paths.Workingfolder

            ' Opens the Inbox of the MAPI namespace in the explorer.
            commonTools.displayFolder(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderInbox))

            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim MyExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            MyExc.ErrorNumber = enuExceptionNumber.AU7x8106_Init_Error
            Trace.TraceError("Error : " & MyExc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")

            Throw MyExc
        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' <para>InitComplete phase objectives:</para> 
    '''- finish up the initialization of the Outlook elements before running the test. 
    ''' </summary>
    ''' <remarks>
    ''' </remarks> 
    Public Overrides Function InitComplete() As ReadyState
        Dim oMail As OutlookInterop.MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try
            Dim result As ReadyState

            ' If the common tasks are not READY, the registry, the dictionary and the message
            ' are left untouched.
            result = My.Component.InitComplete.CommonTasks
            If result.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return result
            End If

            'Delete the jalralor dictionary file if it exists
            DeleteJalralorDictionary()
            'Save the values of the Proffing Tools registry 
            Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(CUSTOM_DICTIONARY, True)
            ' When the key is absent nothing is saved or registered, and the dictionary lists
            ' keep their previous contents.
            If regKey IsNot Nothing Then
                registryOldDictionnaries = New List(Of RegistryValue)
                registryNewDictionnaries = New List(Of RegistryValue)
                GetDicRegistryValues(regKey)
                ClearDicRegistryValues(regKey)
                SetNewDicRegistryValues(regKey)
                regKey.Close()
            End If

            'Opening of the mail
            oMail = My.Component.ApplicationManager.Application.CreateItemFromTemplate(System.IO.Path.Combine(Paths.SourceFilePath, "106.oft"))
            ' The JALRALOR user property tags the item. PreTest and TestComplete find the open
            ' message by this tag.
            oMail.UserProperties.Add("JALRALOR", OutlookInterop.OlUserPropertyType.olText)
            ' The item is saved before EntryID is read, because Outlook assigns the ID on
            ' save. TestComplete uses this ID to delete the saved copy.
            oMail.Save()
            entryId = oMail.EntryID
            oMail.Display()
            oMail.GetInspector.Activate()
            CType(oMail.GetInspector.WordEditor, WordInterop.Document).ShowSpellingErrors = True
            CType(oMail.GetInspector.WordEditor, WordInterop.Document).ShowGrammaticalErrors = True
            CType(oMail.GetInspector.WordEditor, WordInterop.Document).Application.Options.CheckSpellingAsYouType = True
            CType(oMail.GetInspector.WordEditor, WordInterop.Document).Application.Options.CheckGrammarAsYouType = True
            ' This clears Word's Ignore All list and marks the body as unchecked. Words
            ' ignored in an earlier session are then flagged again and the text is rechecked.
            CType(oMail.GetInspector.WordEditor, WordInterop.Document).Application.ResetIgnoreAll()
            CType(oMail.GetInspector.WordEditor, WordInterop.Document).SpellingChecked = False
            oMail.GetInspector.WindowState = OutlookInterop.OlWindowState.olMaximized
            'Getting windows handle
            My.Component.ApplicationManager.ActiveInspectorHandle = dialogBoxTools.findHwndWindow(oMail.GetInspector.Caption, "rctrl_renwnd32")

            result = My.Component.InitComplete.FinalTasks(True)
            If result.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim MyExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            MyExc.ErrorNumber = enuExceptionNumber.AU7x8106_InitComplete_Error
            Trace.TraceError("Error : " & MyExc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw MyExc
        Finally
            ' This only drops the local reference to the COM item. The open message stays
            ' displayed for the test.
            oMail = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region "PreTest"

    ''' <summary> 
    ''' PreTest phase objectives: 
    '''- check that one Explorer is open 
    '''- verify the opening of the email 
    ''' </summary> 
    ''' <remarks></remarks> 
    Public Overrides Function PreTest() As ReadyState
        Dim oMail As OutlookInterop.MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            Dim result As ReadyState

            result = My.Component.PreTest.CommonTasks()
            If result.ReadyState <> EnuReadyState.Ok Then
                Return result
            End If

            result = My.Component.PreTest.hasExplorer
            If result.ReadyState <> EnuReadyState.Ok Then
                Return result
            End If

            'Activate the application
            My.Component.ApplicationManager.Activate(False)

            'Get opened item
            oMail = commonTools.getObjectTaggedFromInspector("JALRALOR", OutlookInterop.OlItemType.olMailItem)

            ' getObjectTaggedFromInspector may return Nothing. isObjectOpened is checked
            ' before oMail is dereferenced.
            result = My.Component.PreTest.isObjectOpened(oMail)
            If result.ReadyState <> EnuReadyState.Ok Then
                Return result
            End If

            ' The message counts as ready only if the template's bookmarks t01, s01 and s02
            ' are present in the Word body.
            result = My.Component.PreTest.BookmarkExists(oMail.GetInspector.WordEditor, New String() {"t01", "s01", "s02"})
            If result.ReadyState <> EnuReadyState.Ok Then
                Return result
            End If

            oMail.GetInspector.WindowState = OutlookInterop.OlWindowState.olMaximized

            result = My.Component.PreTest.FinalTasks
            If result.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim MyExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            MyExc.ErrorNumber = enuExceptionNumber.AU7x8106_PreTest_Error
            Trace.TraceError("Error : " & MyExc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

            Throw MyExc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region "TestComplete"

    ''' <summary> 
    ''' TestComplete phase objectives: 
    '''- closing of the email 
    '''- removal of the folder from the temp folder 
    '''- closing of Microsoft Outlook and reset of beginning parameters 
    ''' </summary> 
    ''' <remarks></remarks> 
    Public Overrides Function TestComplete() As ReadyState
        Dim oMail As OutlookInterop.MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            Dim result As ReadyState

            result = My.Component.TestComplete.CommonTasks()
            If result.ReadyState <> EnuReadyState.Ok Then
                ' When the common tasks fail, the user's registry values are still restored
                ' unless the state is UNKNOWN. The message and the dictionary changes are left
                ' as they are in that case.
                If result.ReadyState <> EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParams)
                End If
                Return result
            End If

            'Restore User Parameters
            My.Component.TestComplete.RestoreParamUser(userParams)

            'Get the opened windows
            oMail = commonTools.getObjectTaggedFromInspector("JALRALOR", OutlookInterop.OlItemType.olMailItem)
            If oMail IsNot Nothing Then
                ' The message is closed with olDiscard, so edits made during the test are not
                ' saved over the stored item before it is deleted.
                oMail.Close(OutlookInterop.OlInspectorClose.olDiscard)
            End If

            'Delete the saved mail
            oMail = commonTools.getItemFromId(entryId, My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderDrafts).StoreID)
            jalralorManager.deleteCompleteItem(oMail, "JALRALORMail106")

            'Restore registry values
            My.Component.TestComplete.RestoreRegistryValues(userParams)

            ' The dictionary file is removed and the saved dictionary entries are put back
            ' after the user's registry values are restored.
            DeleteJalralorDictionary()
            ResetRegistry()

            result = My.Component.TestComplete.FinalTasks(Paths)
            ' When the final tasks are not READY, this returns without closing the
            ' application.
            If result.ReadyState <> EnuReadyState.Ok Then
                Return result
            End If
            'Application closing 
            My.Component.ApplicationManager.CloseApplication(False)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim MyExc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            MyExc.ErrorNumber = enuExceptionNumber.AU7x8106_TestComplete_Error
            Trace.TraceError("Error : " & MyExc.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

            Throw MyExc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "InitComplete, PreTest, TestComplete Additional Functions : "

    Private Sub ResetRegistry()
        Dim regKey As Microsoft.Win32.RegistryKey = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "ResetRegistry")
        Try
            'Restore the saved values of the Proffing Tools registry
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(CUSTOM_DICTIONARY, True)
            If regKey IsNot Nothing Then
                ' The key is cleared before the saved entries are written back, so the
                ' JALRALOR entry and the shifted names do not survive. If nothing was saved at
                ' InitComplete, the old list is Nothing and the key is left empty. Errors are
                ' swallowed.
                ClearDicRegistryValues(regKey)
                RestoreDicRegistryValues(regKey)
                regKey.Close()
            End If
            TraceHelp.FinTrace(Me.GetType().ToString, "ResetRegistry")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub GetDicRegistryValues(regKey As Microsoft.Win32.RegistryKey)
        TraceHelp.DebutTrace(Me.GetType().ToString, "GetDicRegistryValues")
        Try
            For Each customDicName As String In regKey.GetValueNames()
                ' Two separate RegistryValue objects are built per entry.
                ' SetNewDicRegistryValues renames the entries of the new list in place, while
                ' the old list must keep the original names for RestoreDicRegistryValues.
                registryOldDictionnaries.Add(New RegistryValue(customDicName, regKey.GetValueKind(customDicName), regKey.GetValue(customDicName)))
                registryNewDictionnaries.Add(New RegistryValue(customDicName, regKey.GetValueKind(customDicName), regKey.GetValue(customDicName)))
            Next
            TraceHelp.FinTrace(Me.GetType().ToString, "GetDicRegistryValues")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub ClearDicRegistryValues(regKey As Microsoft.Win32.RegistryKey)
        TraceHelp.DebutTrace(Me.GetType().ToString, "ClearDicRegistryValues")
        Try
            For Each customDicName As String In regKey.GetValueNames()
                ' The names were read into an array before the loop, so deleting values while
                ' iterating does not disturb it. Errors are swallowed.
                regKey.DeleteValue(customDicName)
            Next
            TraceHelp.FinTrace(Me.GetType().ToString, "ClearDicRegistryValues")
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Registers JALRALOR.DIC as custom dictionary "1" and moves every saved entry up one slot
    ''' so none of them is overwritten. This must run after ClearDicRegistryValues, because the
    ''' shifted names are written into a key that still holds the old ones otherwise. For
    ''' example "1"=CUSTOM.DIC becomes "2"=CUSTOM.DIC and "3_x_y" becomes "4_x_y". Names with no
    ''' numeric prefix are written back unchanged. Errors are swallowed, so the key can be left
    ''' partly written.
    ''' </summary>
    Private Sub SetNewDicRegistryValues(regKey As Microsoft.Win32.RegistryKey)
        Dim objRegValue As RegistryValue
        Dim oldNames() As String
        Dim sb As New System.Text.StringBuilder
        TraceHelp.DebutTrace(Me.GetType().ToString, "SetNewDicRegistryValues")
        Try
            regKey.SetValue("1", "JALRALOR.DIC", Microsoft.Win32.RegistryValueKind.String)
            For Each objRegValue In registryNewDictionnaries
                Select Case objRegValue.Type
                    Case Microsoft.Win32.RegistryValueKind.String
                        Dim tmpValue As Integer = 0
                        If Integer.TryParse(objRegValue.Name, tmpValue) Then
                            ' A purely numeric string name is shifted by one, e.g. "2" becomes
                            ' "3".
                            objRegValue.Name = (CInt(objRegValue.Name) + 1).ToString
                        ElseIf objRegValue.Name.IndexOf("_") <> -1 Then
                            ' Only the part before the first underscore is renumbered. The
                            ' remaining parts are rejoined with underscores, so "2_a_b"
                            ' becomes "3_a_b".
                            oldNames = objRegValue.Name.Split("_"c)
                            If Integer.TryParse(oldNames(0), tmpValue) Then
                                oldNames(0) = (CInt(oldNames(0)) + 1).ToString
                                sb.Length = 0
                                For x As Integer = 1 To oldNames.GetUpperBound(0)
                                    sb.Append("_")
                                    sb.Append(oldNames(x))
                                Next
                                objRegValue.Name = oldNames(0) & sb.ToString
                            End If
                        End If
                    Case Microsoft.Win32.RegistryValueKind.Binary
                        ' Binary entries follow the same rule. A name with no underscore is a
                        ' single part, so "5" becomes "6".
                        oldNames = objRegValue.Name.Split("_"c)
                        If Integer.TryParse(oldNames(0), Nothing) Then
                            oldNames(0) = (CInt(oldNames(0)) + 1).ToString
                            sb.Length = 0
                            For x As Integer = 1 To oldNames.GetUpperBound(0)
                                sb.Append("_")
                                sb.Append(oldNames(x))
                            Next
                            objRegValue.Name = oldNames(0) & sb.ToString
                        End If
                End Select
                ' This writes the entry's original kind and data under its possibly renamed
                ' name.
                regKey.SetValue(objRegValue.Name, objRegValue.Value, objRegValue.Type)
            Next
            TraceHelp.FinTrace(Me.GetType().ToString, "SetNewDicRegistryValues")
        Catch ex As Exception
        End Try
    End Sub
    Private Sub RestoreDicRegistryValues(regKey As Microsoft.Win32.RegistryKey)
        TraceHelp.DebutTrace(Me.GetType().ToString, "RestoreDicRegistryValues")
        Try
            ' The list is Nothing when the key did not exist at InitComplete.
            If registryOldDictionnaries IsNot Nothing Then
                For Each objRegValue As RegistryValue In registryOldDictionnaries
                    regKey.SetValue(objRegValue.Name, objRegValue.Value, objRegValue.Type)
                Next
            End If
            TraceHelp.FinTrace(Me.GetType().ToString, "RestoreDicRegistryValues")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub DeleteJalralorDictionary()
        ' The file is looked for in %APPDATA%\Microsoft\UProof. A missing file is not an
        ' error.
        Dim sAppData As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft\UProof")
        If My.Computer.FileSystem.FileExists(sAppData + "\JALRALOR.DIC") Then
            My.Computer.FileSystem.DeleteFile(sAppData + "\JALRALOR.DIC")
        End If
    End Sub

#End Region

#Region "Exception code"
    ''' <summary> 
    ''' Exception numbers for the class 
    ''' </summary>
    ''' <remarks></remarks> 
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each phase has its own error number so that a logged error identifies the phase that
        ''' failed. The numbers are consecutive in phase order.
        ''' </summary>
        AU7x8106_PreInit_Error = 74541652
        AU7x8106_Init_Error = 74541653
        AU7x8106_InitComplete_Error = 74541654
        AU7x8106_PreTest_Error = 74541655
        AU7x8106_Test_Error = 74541656
        AU7x8106_TestComplete_Error = 74541657
    End Enum

#End Region

#End Region

#Region "Private classes"
    ''' <summary>
    ''' Class to save a registry value
    ''' </summary>
    ''' <remarks></remarks>
    Private Class RegistryValue
        ''' <summary>
        ''' These fields hold a snapshot of one registry value: its kind, its name and its data,
        ''' as read from the key.
        ''' </summary>
        Private pieType As Microsoft.Win32.RegistryValueKind
        Private pisName As String
        Private pioValue As Object

        ''' <summary>
        ''' Initializes a new instance of the RegistryValue class
        ''' </summary>
        ''' <param name="valueName">Name of the value</param>
        ''' <param name="valueType">Type of the value</param>
        ''' <param name="valueContent">Content of the value</param>
        ''' <remarks></remarks>
        Public Sub New(valueName As String, valueType As Microsoft.Win32.RegistryValueKind, valueContent As Object)
            Me.Name = valueName
            Me.Type = valueType
            Me.Value = valueContent
        End Sub
        Public Property Type As Microsoft.Win32.RegistryValueKind
            Get
                Return pieType
            End Get
            Set(value As Microsoft.Win32.RegistryValueKind)
                pieType = value
            End Set
        End Property
        Public Property Name As String
            Get
                Return pisName
            End Get
            Set(value As String)
                pisName = value
            End Set
        End Property
        Public Property Value As Object
            Get
                Return pioValue
            End Get
            Set(newValue As Object)
                pioValue = newValue
            End Set
        End Property
    End Class
#End Region
End Class
