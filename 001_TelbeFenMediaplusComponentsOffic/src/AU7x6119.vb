' Drives one assigned unit through the base class's lifecycle overrides against Outlook: PreInit,
' Init, InitComplete, PreTest, Test and TestComplete each run shared My.Component phase helpers in
' sequence and hand back the first ReadyState that is not Ok. PreInit saves registry values and
' user parameters into the userParameters field, and TestComplete restores them from that same
' instance, so the field links the first and last phases. InitComplete, Test and TestComplete use
' dialogBox for the same four-step help-window search. InitComplete and TestComplete close the
' window when found, while Test scores on whether it exists. Unexpected exceptions in every phase
' are wrapped with a phase-specific number from enuExceptionNumber.
Imports TelbeFen.Mediaplus.Client.Plugin.Base

Friend Class AU7x6119
    Inherits AssignedUnitModel


#Region " Membres "
    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit and passed to RestoreParamUser and
    ''' RestoreRegistryValues in TestComplete, so both phases work on this one instance.
    ''' </summary>
    Private userParameters As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.UserParameters
    Private jalralorManager As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.JalralorFolderManager
    ''' <summary>
    ''' Shows the Contacts explorer maximized in PreInit and the Inbox folder in Init.
    ''' </summary>
    Private common As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.Common
    ''' <summary>
    ''' Provides the window lookup by title and class name, the closing and the foreground
    ''' activation used for the help window.
    ''' </summary>
    Private dialogBox As New TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.DialogBox
#End Region

#Region " Prop "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim guidValue As New System.Guid()
            Return guidValue
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the Outlook component's Paths type; the getter casts whatever
    ''' the base holds, so CType throws InvalidCastException if the base was given an incompatible
    ''' object, and the setter writes straight through to the base.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Get
            Return CType(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region " Erreurs "
    ''' <summary>
    ''' Each phase wraps unexpected errors with its own number, consecutive in phase order from
    ''' PreInit to TestComplete, so the number alone identifies the failing override.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x6119_PreInit_Error = 42506580
        AU7x6119_Init_Error = 42506581
        AU7x6119_InitComplete_Error = 42506582
        AU7x6119_PreTest_Error = 42506583
        AU7x6119_Test_Error = 42506584
        AU7x6119_TestComplete_Error = 42506585
    End Enum
#End Region

#Region " PreInit "
    ''' <summary>
    ''' Runs the pre-initialisation checks as a chain: each helper returns a ReadyState, and the
    ''' first one that is not Ok is returned unchanged, skipping every later step.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Gestion de l'arret du plugin
            Dim r As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            r = My.Component.PreInit.initAU(Resources)
            If Not r.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then Return r

            r = My.Component.PreInit.IsValidApplication
            If Not r.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then Return r

            ' Registry values are recorded right after this check passes and before CommonTasks.
            ' If CommonTasks or isCorrectAccount then fails, the registry values are already saved
            ' in userParameters, but SaveParamUser and the explorer display never run.
            r = My.Component.PreInit.IsDialogBoxClosed
            If Not r.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then Return r

            'Enregistre les valeurs de la base de registres
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Effectue les tâches communes à toutes les UO
            r = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Me.Paths)
            If Not r.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then Return r
            r = My.Component.PreInit.isCorrectAccount
            If Not r.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then Return r

            'Sauvegarde certains paramètres utilisateurs
            My.Component.PreInit.SaveParamUser(userParameters)
            ' Opens the Contacts default folder in a maximized explorer after the user parameters
            ' are saved and before FinalTasks.
            Me.common.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)
            'Effectue les tâche de fin 
            r = My.Component.PreInit.FinalTasks
            If Not r.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return r
            End If
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name, given this phase's number,
            ' written to the trace as an error and thrown; the later phases repeat this pattern.
            Dim e As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU7x6119_PreInit_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw e
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit
    End Function
#End Region

#Region " Init "
    ''' <summary>
    ''' Runs the common init tasks, then shows the Inbox before the final tasks; FinalTasks' result
    ''' is not checked, so only CommonTasks can end this phase early.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim Result As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        ' Active la trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim fichierinfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim Folderinfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oldfolderinfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try
            Dim r As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            'Réalise les tâches communes à toutes les UAs
            r = My.Component.Init.CommonTasks
            If Not r.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return r
            End If

            Folderinfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            Folderinfos.SourceFolder = Me.Paths.SourceFilePath
            Folderinfos.DestinationFolder = Me.Paths.Workingfolder

            ' The Inbox is reached through the MAPI namespace of the application held by
            ' ApplicationManager; a COM failure here falls into the general catch and becomes an
            ' Init_Error.
            Me.common.displayFolder(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox))

            'Effectue les tâches de fin
            My.Component.Init.FinalTasks()
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch ex As Exception

            Dim e As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU7x6119_Init_Error
            Trace.TraceError("Error : " & e.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw e

        Finally
            ' Runs on every exit path, whether the phase returned early, completed or threw.
            Folderinfos = Nothing
            fichierinfos = Nothing
            oldfolderinfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function
#End Region

#Region " InitComplete "
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Active la trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Gestion de l'arret du plugin
            Dim r As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            'Réalise les tâches communes à toutes les UAs
            r = My.Component.InitComplete.CommonTasks
            If Not r.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return r
            End If
            ' The two resource titles are tried as they are, then each again with two leading
            ' spaces, always with the same window class name; a zero handle means not found. For
            ' example, if Var_HelpWindow_Title gives zero but Var_HelpWindow_Title1 finds a
            ' window, the two padded lookups are skipped, because each runs only while the handle
            ' is still zero.
            Dim hwnd As IntPtr = dialogBox.findHwndWindow(My.Component.Resources.AuResources.GetStringValue("Var_HelpWindow_Title"), "CLViewServer12")
            If hwnd.ToInt32 = 0 Then
                hwnd = dialogBox.findHwndWindow(My.Component.Resources.AuResources.GetStringValue("Var_HelpWindow_Title1"), "CLViewServer12")
            End If
            If hwnd.ToInt32() = 0 Then
                hwnd = dialogBox.findHwndWindow("  " + My.Component.Resources.AuResources.GetStringValue("Var_HelpWindow_Title"), "CLViewServer12")
            End If
            If hwnd.ToInt32() = 0 Then
                hwnd = dialogBox.findHwndWindow("  " + My.Component.Resources.AuResources.GetStringValue("Var_HelpWindow_Title1"), "CLViewServer12")
            End If
            ' Closing is optional: if all four lookups return zero, the phase goes straight on to
            ' FinalTasks.
            If hwnd.ToInt32 <> 0 Then
                dialogBox.closeWindow(hwnd)
            End If
            'Effectue les tâches de fin
            r = My.Component.InitComplete.FinalTasks
            If Not r.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return r
            End If
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim e As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU7x6119_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw e
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function
#End Region

#Region " PreTest "
    ''' <summary>
    ''' Checks the common pre-test tasks and that an explorer exists, then calls Activate(False) on
    ''' the application before FinalTasks; the first non-Ok state is returned.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim Result As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

        ' Active la trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Gestion de l'arret du plugin
            Dim r As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            'Réalise les tâches communes à toutes les UO ne necéccitant pas le Navigateur
            r = My.Component.PreTest.CommonTasks
            If Not r.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then Return r
            r = My.Component.PreTest.hasExplorer
            If Not r.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then Return r
            My.Component.ApplicationManager.Activate(False)
            'Effectue les tâches de fin
            r = My.Component.PreTest.FinalTasks
            If Not r.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return r
            End If
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim e As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU7x6119_PreTest_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw e
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function
#End Region

#Region " Test "
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The caller's Result is replaced before anything else runs, so any earlier content is
        ' discarded even if an exception follows.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            Dim hwnd As IntPtr = dialogBox.findHwndWindow(My.Component.Resources.AuResources.GetStringValue("Var_HelpWindow_Title"), "CLViewServer12")
            If hwnd.ToInt32 = 0 Then
                hwnd = dialogBox.findHwndWindow(My.Component.Resources.AuResources.GetStringValue("Var_HelpWindow_Title1"), "CLViewServer12")
            End If
            If hwnd.ToInt32() = 0 Then
                hwnd = dialogBox.findHwndWindow("  " + My.Component.Resources.AuResources.GetStringValue("Var_HelpWindow_Title"), "CLViewServer12")
            End If
            If hwnd.ToInt32() = 0 Then
                hwnd = dialogBox.findHwndWindow("  " + My.Component.Resources.AuResources.GetStringValue("Var_HelpWindow_Title1"), "CLViewServer12")
            End If
            ' Not finding the window is not an error: Score 0 with the Html_Response_A message is
            ' set and Ok is still returned, so callers must read result.Score rather than the
            ' ReadyState to tell success from failure.
            If hwnd.ToInt32 = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' When found, the window is brought to the foreground and the unit scores 100 with the
            ' HtmlWellDone message; the window stays open here and is closed in TestComplete.
            dialogBox.setForeGroundHwnd(hwnd)
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception

            Dim e As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU7x6119_Test_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw e

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' Test returns a fresh Ok state, whereas the other phases return the base implementation's
        ' result.
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region " TestComplete "
    ''' <summary>
    ''' Restores the environment after the test: closes the help window if present, restores user
    ''' parameters and then registry values from userParameters, and passes Paths to FinalTasks.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Gestion de l'arret du plugin
            Dim r As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            'Réalise les tâches communes à toutes les UAs
            r = My.Component.TestComplete.CommonTasks
            If Not r.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On a non-Ok result the registry is still restored before returning, except for
                ' ShowDialogAndWaitForManualAction, which leaves it unrestored. User parameters
                ' are never restored on this path.
                If Not r.ReadyState = AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then My.Component.TestComplete.RestoreRegistryValues(userParameters)
                Return r
            End If
            Dim hwnd As IntPtr = dialogBox.findHwndWindow(My.Component.Resources.AuResources.GetStringValue("Var_HelpWindow_Title"), "CLViewServer12")
            If hwnd.ToInt32 = 0 Then
                hwnd = dialogBox.findHwndWindow(My.Component.Resources.AuResources.GetStringValue("Var_HelpWindow_Title1"), "CLViewServer12")
            End If
            If hwnd.ToInt32() = 0 Then
                hwnd = dialogBox.findHwndWindow("  " + My.Component.Resources.AuResources.GetStringValue("Var_HelpWindow_Title"), "CLViewServer12")
            End If
            If hwnd.ToInt32() = 0 Then
                hwnd = dialogBox.findHwndWindow("  " + My.Component.Resources.AuResources.GetStringValue("Var_HelpWindow_Title1"), "CLViewServer12")
            End If
            If hwnd.ToInt32 <> 0 Then
                dialogBox.closeWindow(hwnd)
            End If
            'Effectue les tâches de restoration des paramètres utilisateurs
            My.Component.TestComplete.RestoreParamUser(userParameters)
            'Effectue les tâches de restoration de la base de Registres
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            ' FinalTasks runs last and its result is not checked. Restoration runs user parameters
            ' first and registry second, the reverse of PreInit, which saved the registry values
            ' before the user parameters.
            My.Component.TestComplete.FinalTasks(Me.Paths)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim e As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU7x6119_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete
    End Function
#End Region

End Class
