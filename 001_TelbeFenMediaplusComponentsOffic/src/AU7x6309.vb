' Drives one graded Outlook exercise through the plugin lifecycle: PreInit, Init, InitComplete,
' PreTest, Test, then TestComplete. Init builds a contacts exercise folder. InitComplete opens a
' new tagged task, stores its EntryID and loads the list of accepted recipient names. Test scores
' the task 100 if any of its recipients matches that list, otherwise 0. TestComplete discards and
' deletes the task and restores saved user and registry settings. Each phase passes a non-Ok
' ReadyState straight back to the caller. Each phase rethrows WindowsApplicationException
' unchanged and wraps any other exception with its own error number.
Imports System.Reflection
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports OutlookInterop = Microsoft.Office.Interop.Outlook

Friend Class AU7x6309
    Inherits AssignedUnitModel

#Region " Local Class"
    ''' <summary>
    ''' Resource manager that also holds the account type found for the current Outlook profile, so
    ''' the query and result texts can change when no account is configured.
    ''' </summary>
    Public Class ResourceManager
        Inherits TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager

        ''' <summary>
        ''' Starts as Exchange until PreInit or PreTest overwrite it with the detected account type.
        ''' </summary>
        Private stateAccount As Tools.Common.enuAccountType = Tools.Common.enuAccountType.Exchange

        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

        ''' <summary>
        ''' Returns the "Html_Query_NotAccount" resource only when the stored account type is None,
        ''' and "Html_Query" for every other type.
        ''' </summary>
        Public Overrides ReadOnly Property HtmlQuery As String
            Get
                If DefaultStoreType = Tools.Common.enuAccountType.None Then
                    Return GetStringValue("Html_Query_NotAccount")
                Else
                    Return GetStringValue("Html_Query")
                End If
            End Get
        End Property

        Public Property DefaultStoreType() As Tools.Common.enuAccountType
            Get
                Return Me.stateAccount
            End Get
            Set(ByVal value As Tools.Common.enuAccountType)
                Me.stateAccount = value
            End Set
        End Property
    End Class
#End Region

#Region " Implements Properties"
    ''' <summary>
    ''' Reports an empty Guid for this unit.
    ''' </summary>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Hides the base Paths with a typed view; the getter's CType throws if the base holds
    ''' something that is not a Component.Paths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(MyBase.Paths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property
#End Region

#Region " Implements Methods"
    ''' <summary>
    ''' Runs the pre-initialisation checks in a fixed order and returns the first result that is not
    ''' Ok, so later checks never run once one fails.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            Dim readyStateRetour As Client.Plugin.Base.AssignedUnit.ReadyState

            'Test initialisation 
            readyStateRetour = My.Component.PreInit.initAU(Resources)
            ' Each check below returns straight away on a non-Ok state, leaving the caller to act
            ' on it, for example by showing a dialog.
            If Not readyStateRetour.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyStateRetour

            'Vérifie si l'application est ok
            readyStateRetour = My.Component.PreInit.IsValidApplication()
            If Not readyStateRetour.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyStateRetour

            'Vérifit si la boite de dialogue est fermée
            readyStateRetour = My.Component.PreInit.IsDialogBoxClosed
            If Not readyStateRetour.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyStateRetour

            'SaveRegistryValues
            My.Component.PreInit.SaveRegistryValues(userParameters)

            readyStateRetour = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If Not readyStateRetour.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyStateRetour

            readyStateRetour = My.Component.PreInit.isCorrectAccount()
            ' Once the account check passes, the current account type is stored in the nested
            ' ResourceManager; Test later reads it to decide whether grading is possible.
            If Not readyStateRetour.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyStateRetour

            'Store l'account par défault  
            DirectCast(pioResources, ResourceManager).DefaultStoreType = common.getCurrentAccountType()

            'SaveParamUser
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Opens the Tasks folder in a maximised explorer before the final tasks run.
            common.displayExplorer(OutlookInterop.OlDefaultFolders.olFolderTasks, OutlookInterop.OlWindowState.olMaximized)

            ' Only this last check calls FinTrace before returning its non-Ok state.
            readyStateRetour = My.Component.PreInit.FinalTasks
            If Not readyStateRetour.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return readyStateRetour
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Exceptions already typed for the application go up unchanged so their own error
            ' number is kept.
            Throw
        Catch ex As Exception
            'Renvoi d'une exception 1x:6309
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyBase.GetType.ToString, ex)
            ' Any other exception is wrapped, tagged with the PreInit error number, traced, then
            ' thrown.
            wae.ErrorNumber = enuExceptionNumber.AU7x6309_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every check was Ok; the base class gives the final ready state.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim jalralorFolder As OutlookInterop.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Dim folderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim otherFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Try

            Dim readyStateRetour As Client.Plugin.Base.AssignedUnit.ReadyState
            ' If the common init tasks fail, their state is returned and no exercise folder is
            ' created.
            readyStateRetour = My.Component.Init.CommonTasks()
            If Not readyStateRetour.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Return readyStateRetour
            End If
            folderInfos = New Client.Plugin.Base.Component.FolderInfos
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.Workingfolder

            ' Creates the exercise folder under the default Contacts folder and fills it with the
            ' items built from Paths; PreTest later checks both the folder and its item count.
            jalralorFolder = jalralorManager.createJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderContacts)
            jalralorManager.createJalralorItems(jalralorFolder, Paths)
            ' In the Outlook object model, ShowAsOutlookAB lists this contacts folder in the
            ' address book.
            jalralorFolder.ShowAsOutlookAB = True

            ' Refreshes the display of whatever folder the active explorer currently shows.
            common.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)

            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            'Renvoi d'une exception 1x:6310
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU7x6309_Init_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw wae
        Finally
            folderInfos = Nothing
            fileInfos = Nothing
            otherFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Creates the task the user must complete, remembers it for later phases and builds the list
    ''' of names that Test accepts as correct recipients.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim retour As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim taskItem As OutlookInterop.TaskItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try

            retour = My.Component.InitComplete.CommonTasks()
            If Not retour.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return retour
            End If

            ' The new task gets its subject from resources and high importance; the dates are
            ' relative to the day the exercise runs.
            taskItem = My.Component.ApplicationManager.Application.CreateItem(OutlookInterop.OlItemType.olTaskItem)
            taskItem.Subject = My.Component.Resources.AuResources.GetStringValue("subject_task")
            ' Start is tomorrow and due is three days out, so an exercise run on a Monday gets
            ' Tuesday and Thursday.
            taskItem.StartDate = Today.AddDays(1)
            taskItem.DueDate = Today.AddDays(3)
            taskItem.Importance = OutlookInterop.OlImportance.olImportanceHigh
            ' The "JALRALOR" user property tags the task. PreTest, Test and TestComplete find
            ' the open task by this same name through getObjectTaggedFromInspector.
            taskItem.UserProperties.Add("JALRALOR", OutlookInterop.OlUserPropertyType.olText)
            taskItem.Save()

            ' Saved first so the EntryID exists; TestComplete uses this id to find and delete the
            ' task from the Drafts store.
            entryId = taskItem.EntryID

            taskItem.Display()
            taskItem.GetInspector.Activate()
            ' Finds the inspector window by its caption and window class and stores its handle for
            ' the application manager.
            My.Component.ApplicationManager.ActiveInspectorHandle = dialogBox.findHwndWindow(taskItem.GetInspector.Caption, "rctrl_renwnd32")

            recipients = New List(Of String)

            ' "item-count" is a string resource used as the loop bound; a value of "3" reads
            ' "item-1" to "item-3". Each name is resolved through the contacts manager before it
            ' is stored.
            For i As Integer = 1 To My.Component.Resources.AuResources.GetStringValue("item-count")
                recipients.Add(jalralorManager.getUserContactResolveName(My.Component.Resources.AuResources.GetStringValue("item-" + i.ToString)))
            Next

            retour = My.Component.InitComplete.FinalTasks()
            If Not retour.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return retour
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            'Renvoi d'une exception 1x:6311
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU7x6309_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks that the exercise is still in the state InitComplete left it in before the user is
    ''' tested, returning the first non-Ok state.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim jalralorFolder As OutlookInterop.MAPIFolder = Nothing
        Dim taskItem As OutlookInterop.TaskItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try

            Dim readyStateRetour As Client.Plugin.Base.AssignedUnit.ReadyState
            readyStateRetour = My.Component.PreTest.CommonTasks()
            If Not readyStateRetour.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyStateRetour

            readyStateRetour = My.Component.PreTest.hasExplorer()
            If Not readyStateRetour.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyStateRetour

            ' Brings the application forward before the open tagged task is searched for.
            My.Component.ApplicationManager.Activate(False)

            ' The task is found among the open inspectors by its tag; isObjectOpened then decides
            ' whether a missing task stops the phase.
            taskItem = common.getObjectTaggedFromInspector("JALRALOR", OutlookInterop.OlItemType.olTaskItem)

            readyStateRetour = My.Component.PreTest.isObjectOpened(taskItem)
            If Not readyStateRetour.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyStateRetour

            jalralorFolder = jalralorManager.getJalralorExerciseFolder(OutlookInterop.OlDefaultFolders.olFolderContacts)

            readyStateRetour = My.Component.PreTest.FolderExists(jalralorFolder)
            If Not readyStateRetour.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyStateRetour

            ' Checks that the exercise folder still holds the expected number of items, since the
            ' user may have changed them.
            readyStateRetour = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(jalralorFolder)
            If Not readyStateRetour.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return readyStateRetour

            ' The account type is detected again here because the profile may differ from the one
            ' seen at PreInit.
            DirectCast(pioResources, ResourceManager).DefaultStoreType = common.getCurrentAccountType()
            ' The task inspector is put back in front so the user works in it.
            taskItem.GetInspector.Activate()

            readyStateRetour = My.Component.PreTest.FinalTasks()
            If Not readyStateRetour.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyStateRetour
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            'Renvoi d'une exception 1x:6312
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU7x6309_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw wae
        Finally
            taskItem = Nothing
            jalralorFolder = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the task: 0 with a specific message when no account exists or no recipient matches,
    ''' 100 otherwise. The state returned is Ok in all three cases.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim taskItem As OutlookInterop.TaskItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' A fresh result is assigned to the ByRef argument on every call, so no score from an
        ' earlier run survives.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' With no account the task is not examined at all, and the no-account response text is
            ' returned.
            If DirectCast(pioResources, ResourceManager).DefaultStoreType = Tools.Common.enuAccountType.None Then
                result.Score = 0
                result.Message = CType(pioResources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A_NotAccount")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            taskItem = common.getObjectTaggedFromInspector("JALRALOR", OutlookInterop.OlItemType.olTaskItem)
            ' Saves the open task first, so the recipients read below match what the user typed in
            ' the inspector.
            taskItem.Save()

            ' A task with no recipients, or only names absent from the list, scores 0.
            If Not hasCorrectRecipient(taskItem) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Score is all or nothing: any single matching recipient earns full marks.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            'Renvoi d'une exception 1x:6313
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyBase.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU7x6309_Test_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw wae
        Finally
            taskItem = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Removes the exercise task and restores the user's settings, in an order where the open
    ''' window is closed before the stored item is deleted.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim taskItem As OutlookInterop.TaskItem = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try

            Dim readyStateRetour = My.Component.TestComplete.CommonTasks()
            If Not readyStateRetour.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Registry values are restored on failure except when the state asks for a dialog
                ' and manual action.
                If Not readyStateRetour.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return readyStateRetour
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)
            ' Closing with olDiscard drops unsaved edits in the open inspector; if no tagged task
            ' is open, this step is skipped.
            taskItem = common.getObjectTaggedFromInspector("JALRALOR", OutlookInterop.OlItemType.olTaskItem)
            If taskItem IsNot Nothing Then
                taskItem.Close(OutlookInterop.OlInspectorClose.olDiscard)
            End If

            ' Looks the task up again by the EntryID saved in InitComplete, inside the store that
            ' holds the default Drafts folder.
            taskItem = common.getItemFromId(entryId, My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OutlookInterop.OlDefaultFolders.olFolderDrafts).StoreID)
            ' Deletes the task through the folder manager using the name "JALRALORTask309".
            jalralorManager.deleteCompleteItem(taskItem, "JALRALORTask309")

            ' Registry values are restored before the final tasks receive Paths.
            My.Component.TestComplete.RestoreRegistryValues(userParameters)
            My.Component.TestComplete.FinalTasks(Paths)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            'Renvoi d'une exception 1x:6314
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyBase.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU7x6309_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Must run before PreInit, PreTest or Test: their DirectCast to the nested ResourceManager
    ''' succeeds only on the object created here.
    ''' </summary>
    Public Overrides Sub SetResource(ByVal resourceAssembly As System.Reflection.Assembly)
        pioResources = New ResourceManager(Me.GetType.Name, resourceAssembly)
    End Sub

#End Region

#Region " Methods"


    'Permet de vérifier que le destinataire est bien quelqu'un de la liste
    Public Function hasCorrectRecipient(ByVal task As OutlookInterop.TaskItem) As Boolean
        ' Each recipient name is copied into the shared field before the search, because the
        ' findRecipient predicate reads that field rather than a parameter. For example, with the
        ' list holding "A" and "B" and the task holding "C" then "B", the second recipient returns
        ' True.
        For Each recipient As OutlookInterop.Recipient In task.Recipients
            recipientName = recipient.Name
            ' Exists calls findRecipient once per list entry until one returns True; the list is
            ' Nothing until InitComplete has filled it.
            If recipients.Exists(AddressOf findRecipient) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Predicate for List.Exists; it compares its argument with recipientName, so
    ''' hasCorrectRecipient must set that field before each use.
    ''' </summary>
    Public Function findRecipient(ByVal pisNameRecipient As String) As Boolean
        If pisNameRecipient = recipientName Then
            Return True
        End If
        Return False
    End Function

#End Region

#Region "Private variables"

    ''' <summary>
    ''' Saved by PreInit and restored by TestComplete, so the same instance must live across the
    ''' whole lifecycle.
    ''' </summary>
    Private userParameters As UserParameters = New UserParameters()
    Private jalralorManager As JalralorFolderManager = New JalralorFolderManager()
    Private common As Tools.Common = New Tools.Common()
    Private dialogBox As DialogBox = New DialogBox()
    ''' <summary>
    ''' Holds the recipient currently being compared; it is shared state between hasCorrectRecipient
    ''' and findRecipient.
    ''' </summary>
    Private recipientName As String
    ''' <summary>
    ''' Accepted recipient names, filled once by InitComplete.
    ''' </summary>
    Private recipients As List(Of String)
    ''' <summary>
    ''' Empty until InitComplete saves the task; TestComplete relies on it to find the task to
    ''' delete.
    ''' </summary>
    Private entryId As String = String.Empty
#End Region

#Region " Enum exceptions"
    '''-----------------------------------------------------------------------------
    ''' <summary> 
    ''' Définition des numéros d'erreurs. 
    ''' </summary>
    '''-----------------------------------------------------------------------------
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' One consecutive number per phase, set on the wrapped exception in that phase's catch
        ''' block.
        ''' </summary>
        AU7x6309_PreInit_Error = 42506745
        AU7x6309_Init_Error = 42506746
        AU7x6309_InitComplete_Error = 42506747
        AU7x6309_PreTest_Error = 42506748
        AU7x6309_Test_Error = 42506749
        AU7x6309_TestComplete_Error = 42506750
    End Enum
#End Region

End Class
