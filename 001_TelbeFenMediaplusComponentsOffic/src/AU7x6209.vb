' Runs one graded Outlook exercise through the lifecycle overrides of AssignedUnitModel. PreInit
' prepares Outlook and saves registry and user settings. InitComplete creates and shows a
' high-importance draft with read receipt and delivery report both off, and Test scores how the
' learner has set those two flags. Later phases find the draft again through its "JALRALOR" user
' property, and TestComplete uses the EntryID kept in entryId to delete it. Every phase wraps
' unexpected exceptions in WindowsApplicationException with that phase's number from
' enuExceptionNumber, and most phases return the first non-Ok ReadyState from their helpers
' unchanged.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Common
Imports System.Windows.Forms

Friend Class AU7x6209
    Inherits AssignedUnitModel

    ''' <summary>
    ''' The same instance is passed to SaveRegistryValues and SaveParamUser in PreInit and to
    ''' RestoreParamUser and RestoreRegistryValues in TestComplete, so it must live on this object
    ''' across all phases for the restore to see what was saved.
    ''' </summary>
    Dim userParameters As New UserParameters()
    ''' <summary>
    ''' Used only in TestComplete, to delete the exercise draft once grading is over.
    ''' </summary>
    Dim jalralorManager As New JalralorFolderManager
    ''' <summary>
    ''' Outlook helpers that show the explorer or a folder and find the tagged draft, either in an
    ''' open inspector or by EntryID and store ID.
    ''' </summary>
    Dim common As New Tools.Common
    ''' <summary>
    ''' Used in InitComplete to look up the window handle of the draft's inspector.
    ''' </summary>
    Dim dialogBox As New DialogBox
    ''' <summary>
    ''' Empty until InitComplete saves the draft and copies its EntryID here; TestComplete pairs it
    ''' with the Drafts store ID to fetch the item again.
    ''' </summary>
    Dim entryId As String = String.Empty

#Region "Interne"
    ''' <summary>
    ''' One error number per phase, set on the wrapping WindowsApplicationException; the values run
    ''' from 42506638 to 42506643 in the same order as the phases.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x6209_PreInit_Error = 42506638
        AU7x6209_Init_Error = 42506639
        AU7x6209_InitComplete_Error = 42506640
        AU7x6209_PreTest_Error = 42506641
        AU7x6209_Test_Error = 42506642
        AU7x6209_TestComplete_Error = 42506643
    End Enum

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

#End Region

#Region "Propriétés"

    ''' <summary>Path properties from assigned Unit Paths<see cref="TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths"/> class.</summary>
    Protected Shadows Property Paths As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Get
            ' The base class holds Paths as its own type, so DirectCast throws
            ' InvalidCastException if the stored object is not a Component.Paths or derived from
            ' it.
            Return DirectCast(MyBase.Paths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region "Overrides"
    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first non-Ok result as it is. A return
    ''' before SaveRegistryValues leaves nothing saved, and one before SaveParamUser leaves the user
    ''' parameters unsaved.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try


            Dim result As ReadyState

            result = My.Component.PreInit.initAU(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then Return result

            result = My.Component.PreInit.IsValidApplication()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then Return result

            result = My.Component.PreInit.IsDialogBoxClosed()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then Return result

            'Lecture et sauegarde des valeurs de registre 
            My.Component.PreInit.SaveRegistryValues(userParameters)

            result = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then Return result

            'Choix du bon compte
            result = My.Component.PreInit.isCorrectAccount()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then Return result

            'Modification des paramètres de l'utilisateur
            My.Component.PreInit.SaveParamUser(userParameters)

            ' The inbox is shown maximized before FinalTasks, so the learner starts from a visible
            ' main window.
            common.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            result = My.Component.PreInit.FinalTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

        Catch appEx As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6209_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the caller gets the base class's PreInit result, not the local one.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As ReadyState
        Dim sourceFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfosScreenShot As Client.Plugin.Base.Component.FileInfos
        Dim folderInfosSend As Client.Plugin.Base.Component.FolderInfos
        Dim folderInfosScreenShot As Client.Plugin.Base.Component.FolderInfos
        Try
            ' Only the CommonTasks result can stop this phase early.
            Dim result As ReadyState = My.Component.Init.CommonTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return result
            End If

            folderInfosSend = New Client.Plugin.Base.Component.FolderInfos
            folderInfosSend.SourceFolder = Paths.SourceFilePath
            folderInfosSend.DestinationFolder = Paths.Workingfolder

            ' Brings up whatever folder the active explorer currently shows.
            common.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)

            My.Component.Init.FinalTasks()

        Catch appEx As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6209_Init_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            folderInfosSend = Nothing
            fileInfosScreenShot = Nothing
            folderInfosScreenShot = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As ReadyState
        Dim newMail As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim result As ReadyState = My.Component.InitComplete.CommonTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If

            'Création d'un mail
            newMail = My.Component.ApplicationManager.Application.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
            newMail.Body = My.Component.Resources.AuResources.GetStringValue("mail-A_body")
            newMail.To = My.Component.Resources.AuResources.GetStringValue("mail-A_to")
            newMail.Subject = My.Component.Resources.AuResources.GetStringValue("mail-A_subject")

            ' Both options start off. Test gives 100 only when the learner has turned read receipt
            ' on and left the delivery report off.
            newMail.ReadReceiptRequested = False
            newMail.OriginatorDeliveryReportRequested = False

            newMail.Importance = Microsoft.Office.Interop.Outlook.OlImportance.olImportanceHigh
            ' The "JALRALOR" user property is the tag that PreTest, Test and TestComplete pass to
            ' getObjectTaggedFromInspector to find this draft. Renaming it here means renaming it
            ' in all three.
            newMail.UserProperties.Add("JALRALOR", Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)
            ' Outlook assigns an EntryID to a new item only once it is saved, so Save must come
            ' before reading EntryID on the next line.
            newMail.Save()

            entryId = newMail.EntryID

            newMail.Display()

            ' The inspector is activated and maximized so that the caption read below belongs to
            ' the draft's window.
            newMail.GetInspector.Activate()
            newMail.GetInspector.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized


            ' Finds the draft window by its inspector caption and the class name "rctrl_renwnd32"
            ' and stores the handle on ApplicationManager for code outside this class.
            My.Component.ApplicationManager.ActiveInspectorHandle = dialogBox.findHwndWindow(newMail.GetInspector.Caption, "rctrl_renwnd32")

            result = My.Component.InitComplete.FinalTasks()

            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If
        Catch appEx As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6209_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        Finally
            newMail = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As ReadyState
        Dim sourceFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim mailReply As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim result As ReadyState
            result = My.Component.PreTest.CommonTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            result = My.Component.PreTest.hasExplorer()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' Outlook is activated before the tagged draft is searched for among the open
            ' inspectors.
            My.Component.ApplicationManager.Activate(False)

            mailReply = common.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)

            ' The inspector calls below run only when isObjectOpened returns Ok for the item
            ' found, which may be Nothing if no inspector holds the tag.
            result = My.Component.PreTest.isObjectOpened(mailReply)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            mailReply.GetInspector.Activate()
            mailReply.GetInspector.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized

            result = My.Component.PreTest.FinalTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
        Catch appEx As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6209_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        Finally
            mailReply = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function


    ''' <summary>
    ''' The ByRef result is replaced before Try, so the caller always gets a new Result object, even
    ''' when an exception follows.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim mailReply As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try

            ' If this returns Nothing, the property read below raises NullReferenceException,
            ' which the generic Catch wraps with AU7x6209_Test_Error.
            mailReply = common.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)

            ' The checks run in order, and the first failure decides the message. Read receipt off
            ' with delivery report on gives Html_Response_A. Read receipt on with delivery report
            ' on gives Html_Response_B. Read receipt on with delivery report off gives 100 and
            ' HtmlWellDone.
            If Not mailReply.ReadReceiptRequested Then
                'Html_Response_A 
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                ' A failed exercise still returns Ok; the outcome is carried only in result.Score
                ' and result.Message.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If mailReply.OriginatorDeliveryReportRequested Then
                'HtmlResponse_B 
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch appEx As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6209_Test_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        Finally

            mailReply = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function


    Public Overrides Function TestComplete() As ReadyState
        Dim sourceFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim objetMail As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim result As ReadyState = My.Component.TestComplete.CommonTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' With ShowDialogAndWaitForManualAction the registry is left as it is, as the
                ' phase is expected to run again. Any other non-Ok state restores the registry
                ' before returning.
                If result.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return result
            End If

            ' User parameters are restored before the draft is closed, while the registry restore
            ' waits until after the item is deleted.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            objetMail = common.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)


            If Not objetMail Is Nothing Then
                ' olDiscard closes the inspector without saving the learner's changes, so the
                ' stored draft stays as InitComplete saved it.
                objetMail.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
            End If

            ' The item is fetched again by the EntryID kept from InitComplete, looked up in the
            ' store of the default Drafts folder, not through the closed inspector.
            objetMail = common.getItemFromId(entryId, My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDrafts).StoreID)

            ' Deletes the exercise draft, passing the label "JALRALORMail209" along with it.
            jalralorManager.deleteCompleteItem(objetMail, "JALRALORMail209")


            My.Component.TestComplete.RestoreRegistryValues(userParameters)
            ' FinalTasks gets the same Paths that PreInit passed to CommonTasks.
            My.Component.TestComplete.FinalTasks(Paths)

        Catch appEx As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6209_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' As in the other phases, success returns the base class's result.
        Return MyBase.TestComplete()

    End Function

#End Region
End Class
