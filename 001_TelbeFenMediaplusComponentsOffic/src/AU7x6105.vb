' Drives one assigned unit through its lifecycle phases against a running Outlook. PreInit
' validates the environment, saves registry values and user parameters into currentUserParameters,
' and shows the Inbox maximized. InitComplete opens a new draft from the 105.oft template, tags it
' with the JALRALOR user property, saves it and keeps its EntryID in entryId. PreTest finds that
' tagged draft among open inspectors and checks its text, and TestComplete discards and deletes
' it, then restores the saved registry values and parameters. Each phase runs the shared
' My.Component CommonTasks first and FinalTasks last, and returns early when a checked ReadyState
' is not Ok.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base

Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools

Partial Friend Class AU7x6105
    Inherits AssignedUnitModel


#Region "Enum"

    ''' <summary>
    ''' One error number per lifecycle phase; a phase that catches an exception other than
    ''' WindowsApplicationException sets its number on the wrapping exception, so the log shows
    ''' which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x6105_PreInit_Error = 42506482
        AU7x6105_Init_Error = 42506483
        AU7x6105_InitComplete_Error = 42506484
        AU7x6105_PreTest_Error = 42506485
        AU7x6105_Test_Error = 42506486
        AU7x6105_TestComplete_Error = 42506487
    End Enum

#End Region

#Region "Variables"

    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit and read back by
    ''' RestoreRegistryValues and RestoreParamUser in TestComplete, so the same instance must
    ''' survive from the first phase to the last.
    ''' </summary>
    Dim currentUserParameters As UserParameters = New UserParameters()
    Dim jalralorManager As JalralorFolderManager = New Tools.JalralorFolderManager
    Dim commonTool As Tools.Common = New Tools.Common
    Dim dialogBoxTool As DialogBox = New DialogBox
    ''' <summary>
    ''' EntryID of the tagged draft, set in InitComplete and empty until then; TestComplete pairs it
    ''' with the Drafts store ID to fetch the item again for deletion.
    ''' </summary>
    Dim entryId As String = String.Empty

#End Region

#Region "Association / Héritage"

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Gives the base Paths the component-specific type; the getter's DirectCast throws
    ''' InvalidCastException if the base holds a Paths of another type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(MyBase.Paths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first non-Ok ReadyState at once: AU setup,
    ''' working application, dialog box closed, common tasks, then account. Registry values are
    ''' saved before CommonTasks and user parameters only after the account check, so a run stopped
    ''' at the account check has saved only the registry.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim IsReady As AssignedUnit.ReadyState


            ' Obtention solution et AU
            IsReady = My.Component.PreInit.initAU(Resources)
            If IsReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return IsReady

            ' Verifie l'application de travail 
            IsReady = My.Component.PreInit.IsValidApplication()
            If IsReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return IsReady

            ' Verifie si le dialogBox est fermée
            IsReady = My.Component.PreInit.IsDialogBoxClosed()
            If IsReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return IsReady

            ' Sauvegarde registre
            My.Component.PreInit.SaveRegistryValues(currentUserParameters)

            ' Tache Commune
            IsReady = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If IsReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return IsReady

            ' vérification du compte de travail
            IsReady = My.Component.PreInit.isCorrectAccount()
            If IsReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return IsReady

            ' sauvegardes des paramétres des utilisateurs
            My.Component.PreInit.SaveParamUser(currentUserParameters)

            ' Leaves an Inbox explorer maximized for later phases: Init reads the active
            ' explorer's current folder and PreTest checks hasExplorer.
            commonTool.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            ' Taches finales
            IsReady = My.Component.PreInit.FinalTasks()
            If IsReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return IsReady
            End If

        Catch ex As WindowsApplicationException
            ' en cas de problème géré 
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException from the shared tasks already carries its own number,
            ' so it is rethrown unchanged after closing the trace.
            Throw
        Catch ex As Exception
            ' en cas de problème non - prévu
            Dim LogEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            ' Any other exception is wrapped with this phase's number and the original as inner
            ' exception, then written to the trace log and thrown.
            LogEx.ErrorNumber = enuExceptionNumber.AU7x6105_PreInit_Error

            Trace.TraceError("Error : " & LogEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw LogEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every checked step returned Ok; the base class then supplies the
        ' phase's ReadyState.
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfosSourceCourrielModele As Client.Plugin.Base.Component.FileInfos
        Dim folderSourceInfos, folderWorkingInfos As Client.Plugin.Base.Component.FolderInfos

        Try
            ' Taches communes à toutes les AU's
            Dim isReady As AssignedUnit.ReadyState = My.Component.Init.CommonTasks()
            ' Unlike PreInit, the trace is closed before this early return.
            If isReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return isReady
            End If

            folderSourceInfos = New Client.Plugin.Base.Component.FolderInfos
            With folderSourceInfos
                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths.Workingfolder
            End With

            ' ActiveExplorer() returns Nothing when Outlook has no explorer window; the
            ' NullReferenceException that follows is caught below and rethrown as
            ' AU7x6105_Init_Error.
            commonTool.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)

            ' Taches finales
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            ' en cas de problème géré 
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            ' en cas de problème non - prévu
            Dim LogEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            LogEx.ErrorNumber = enuExceptionNumber.AU7x6105_Init_Error

            Trace.TraceError("Error : " & LogEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw LogEx
        Finally
            folderSourceInfos = Nothing
            fileInfosSourceCourrielModele = Nothing
            folderWorkingInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Creates the draft the test works on and makes its inspector the active, maximized window
    ''' before FinalTasks runs.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim mail As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Try
            ' Taches communes à toutes les AU's
            Dim IsReady As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If IsReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return IsReady
            End If

            ' The template is opened as a new draft; the JALRALOR user property tags it so
            ' PreTest and TestComplete can find this exact message among the open inspectors.
            mail = DirectCast(My.Component.ApplicationManager.Application.CreateItemFromTemplate(System.IO.Path.Combine(Paths.SourceFilePath, "105.oft")), Microsoft.Office.Interop.Outlook.MailItem)
            mail.UserProperties.Add("JALRALOR", Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText)
            ' The item must be saved before EntryID is read, since a new unsaved item has no
            ' EntryID; the saved draft is stored in Drafts, which is where TestComplete looks it
            ' up.
            mail.Save()
            entryId = mail.EntryID


            mail.Display()
            mail.GetInspector.Activate()
            mail.GetInspector.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized

            ' Finds the native window of the draft's inspector by its caption and the window class
            ' rctrl_renwnd32 and stores that handle on ApplicationManager.ActiveInspectorHandle
            ' for the shared component code.
            My.Component.ApplicationManager.ActiveInspectorHandle = dialogBoxTool.findHwndWindow(mail.GetInspector.Caption, "rctrl_renwnd32")


            ' Taches finales
            IsReady = My.Component.InitComplete.FinalTasks()
            If IsReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return IsReady
            End If

        Catch ex As WindowsApplicationException
            ' en cas de problème géré 
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' en cas de problème non - prévu
            Dim LogEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            LogEx.ErrorNumber = enuExceptionNumber.AU7x6105_InitComplete_Error

            Trace.TraceError("Error : " & LogEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw LogEx
        Finally
            mail = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Looks the draft up by its JALRALOR tag among open inspectors rather than by entryId, so the
    ''' checks see the message as it is currently open; isObjectOpened must pass before
    ''' textCorrectInMail is called on the same item.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim mail As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        Try
            ' Taches communes à toutes les AU's
            Dim IsReady As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If IsReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return IsReady

            ' Vérification explorer 
            IsReady = My.Component.PreTest.hasExplorer()
            If IsReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return IsReady

            My.Component.ApplicationManager.Activate(False)
            mail = DirectCast(commonTool.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem), Microsoft.Office.Interop.Outlook.MailItem)

            ' controls
            IsReady = My.Component.PreTest.isObjectOpened(mail)
            If IsReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return IsReady

            IsReady = My.Component.PreTest.textCorrectInMail(mail)
            If IsReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return IsReady
            ' The inspector is brought to the front and maximized only after both checks have
            ' passed.
            mail.GetInspector.Activate()
            mail.GetInspector.WindowState = Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized

            ' Taches finales
            IsReady = My.Component.PreTest.FinalTasks()
            If IsReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return IsReady
            End If

        Catch ex As WindowsApplicationException
            ' en cas de problème géré 
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            ' en cas de problème non - prévu
            Dim LogEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            LogEx.ErrorNumber = enuExceptionNumber.AU7x6105_PreTest_Error

            Trace.TraceError("Error : " & LogEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw LogEx
        Finally
            mail = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' When CommonTasks is not Ok, registry values are restored at once unless the state is
    ''' ShowDialogAndWaitForManualAction, in which case the registry stays as the test left it; user
    ''' parameters are not restored on this path.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim mail As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        Try
            ' Taches communes à toutes les AU's
            Dim IsReady As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If IsReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If IsReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(currentUserParameters)
                End If
                Return IsReady
            End If

            My.Component.TestComplete.RestoreParamUser(currentUserParameters)

            ' The tagged draft is discarded from its inspector without saving, then fetched again
            ' through entryId and the Drafts store ID and deleted, so it is removed whether or not
            ' an inspector still had it open.
            mail = DirectCast(commonTool.getObjectTaggedFromInspector("JALRALOR", Microsoft.Office.Interop.Outlook.OlItemType.olMailItem), Microsoft.Office.Interop.Outlook.MailItem)

            If Not (mail Is Nothing) Then
                mail.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
            End If
            mail = DirectCast(commonTool.getItemFromId(entryId, My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDrafts).StoreID), Microsoft.Office.Interop.Outlook.MailItem)
            jalralorManager.deleteCompleteItem(mail, "JALRALORMail105")

            ' On the success path the registry is restored after user parameters and after the
            ' draft is gone, before FinalTasks receives Paths.
            My.Component.TestComplete.RestoreRegistryValues(currentUserParameters)

            ' Taches finales
            My.Component.TestComplete.FinalTasks(Paths)

        Catch ex As WindowsApplicationException
            ' en cas de problème géré 
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            ' en cas de problème non - prévu
            Dim LogEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            LogEx.ErrorNumber = enuExceptionNumber.AU7x6105_TestComplete_Error

            ' Same wrapping as the other phases, using AU7x6105_TestComplete_Error; registry and
            ' parameters are not restored when an exception reaches here.
            Trace.TraceError("Error : " & LogEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw LogEx
        Finally
            mail = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

End Class
