' Runs one Outlook exercise unit through the plugin lifecycle phases: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. Each phase calls the matching My.Component step helpers in a
' fixed order and returns the first ReadyState that is not Ok. Otherwise it hands back the base
' class result. The shared userParameters instance is filled by PreInit's save calls and read back
' by TestComplete's restore calls, so both phases must run on the same object. Test scores the
' learner by locating a dialog window and checking for a visible child page whose text contains an
' expected tab name. In every phase, WindowsApplicationException passes through untouched, while
' any other exception is wrapped with a phase-specific error number and logged.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Common
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports Microsoft.Office.Interop

''' <summary>
''' One assigned unit whose phases are called by the plugin host. The fields below keep their state
''' between those calls.
''' </summary>
Friend Class AU7x6216 : Inherits AssignedUnitModel

#Region "Declaration des variables"

    ''' <summary>
    ''' Shared across phases: PreInit stores registry values and user parameters into it, and
    ''' TestComplete restores them from it. Replacing this instance between phases would lose the
    ''' saved values.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private jalralorManager As New AssignedUnits.Tools.JalralorFolderManager
    ''' <summary>
    ''' Used for the Outlook display steps: opening the Inbox explorer in PreInit and showing the
    ''' current folder in Init.
    ''' </summary>
    Private common As New Tools.Common
    ''' <summary>
    ''' Window-handle helper used only by Test to find the dialog, list its children and read their
    ''' class names, visibility and text.
    ''' </summary>
    Private dialogBox As New Tools.DialogBox

    ''' <summary>
    ''' One error number per phase, set on wrapped exceptions so a caller can tell which phase
    ''' failed. The values run consecutively in phase order, from PreInit to TestComplete.
    ''' </summary>
    Friend Enum enuExceptionNumber As Int32
        AU7x6216_PreInit_Error = 42506686
        AU7x6216_Init_Error = 42506687
        AU7x6216_InitComplete_Error = 42506688
        AU7x6216_PreTest_Error = 42506689
        AU7x6216_Test_Error = 42506690
        AU7x6216_TestComplete_Error = 42506691
    End Enum

#End Region

#Region "Récupération du mapping UserParameter"

    ''' <summary>
    ''' Guid is a structure, so returning Nothing gives its default value rather than a null
    ''' reference.
    ''' </summary>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region "Récupération du mapping Component"

    'En facultatif, il est possible de surcharger la méthode pour ajouter ou modifier des chemins

    Protected Shadows Property Paths As Component.Paths
        Get
            ' Both accessors forward to the base property. Because this member is Shadows rather
            ' than Overrides, only code that uses this class's own type, such as Me.Paths below,
            ' goes through it.
            Return MyBase.Paths
        End Get
        Set(value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region "Phase de pré-initialisation"

    'Actions à réaliser avant l'ouverture et l'initialisation de la Polyglotte
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The steps run strictly in order, and any step that reports a state other than Ok is
        ' returned as is. For example, a non-Ok result from IsValidApplication means
        ' SaveRegistryValues, the account check and the Inbox display never run.
        Try

            'Initialisation de l'AU
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            'Contrôle que c'est le bon applicatif
            result = My.Component.PreInit.IsValidApplication
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            result = My.Component.PreInit.IsDialogBoxClosed
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' Registry values are captured before CommonTasks and stored in userParameters, so
            ' TestComplete can put them back with RestoreRegistryValues.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Réalisation des tâches communes pour terminer
            result = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Me.Paths)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' The account check runs only after CommonTasks has succeeded.
            result = My.Component.PreInit.isCorrectAccount()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' User parameters are saved only once the account check has passed. TestComplete
            ' restores them on its success path.
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Opens Outlook's default Inbox folder in a maximized explorer window before the final
            ' tasks run.
            common.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            'Cette étape de post initialisation
            result = My.Component.PreInit.FinalTasks
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

        Catch wex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown with a bare
            ' Throw. This keeps its stack trace and the error number set by the helper that raised
            ' it.
            TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception

            ' Any other exception is wrapped with the class name in the message and the original
            ' as the inner exception. It gets the PreInit error number and is written to the trace
            ' log before being thrown.
            Dim outputException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - " & _
                                                                   "initialisation de la classe : " & _
                                                                   Me.GetType.ToString, ex)
            outputException.ErrorNumber = enuExceptionNumber.AU7x6216_PreInit_Error
            Trace.TraceError("Error : " & outputException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw outputException

        End Try

        TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' When every step passes, the final ready state comes from the base class PreInit.
        Return MyBase.PreInit

    End Function

#End Region

#Region "Phase d'initialisation"

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim explorer As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim info As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos = Nothing
        Dim infod As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim infoSource As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing

        Try

            ' If the common Init tasks report a non-Ok state, that state is returned and the
            ' folder setup below is skipped.
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return result
            End If

            ' The folder descriptor takes the component's source file path as its source and the
            ' working folder as its destination.
            infod = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            infod.SourceFolder = Me.Paths.SourceFilePath
            infod.DestinationFolder = Me.Paths.Workingfolder

            ' Shows whichever folder the Outlook application's active explorer currently has open.
            common.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)
            'Cette étape de post initialisation
            My.Component.Init.FinalTasks()
        Catch wex As WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception

            Dim outputException As New WindowsApplicationException("Une erreur est survenue durant la phase" & _
                                                                   " d'initialisation de la classe : " & _
                                                                   Me.GetType.ToString, ex)
            outputException.ErrorNumber = enuExceptionNumber.AU7x6216_Init_Error
            Trace.TraceError("Error : " & outputException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw outputException
        Finally
            ' The Finally block runs on every exit, including the early return and both throws, so
            ' the locals are always cleared.
            infod = Nothing
            info = Nothing
            infoSource = Nothing
        End Try

        TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function


#End Region

#Region "Phase d'initialisation complete"

    'Cette phase post initialisation permet de basculer d'onglet ou tout autre action
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' Two steps, common tasks then final tasks. Each returns its own non-Ok state before
            ' the base InitComplete is reached.
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If

            result = My.Component.InitComplete.FinalTasks
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If

        Catch wex As WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception

            ' The message reuses the initialization wording, but the error number below identifies
            ' the InitComplete phase.
            Dim outputException As New WindowsApplicationException("Une erreur est survenue durant la phase" & _
                                                                   " d'initialisation de la classe : " & _
                                                                   Me.GetType.ToString, ex)
            outputException.ErrorNumber = enuExceptionNumber.AU7x6216_InitComplete_Error
            Trace.TraceError("Error : " & outputException.ToString)
            TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw outputException
        End Try

        TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function


#End Region

#Region "Phase de pré-test"
    'Le pré-test permet de lancer l'application et/ou de récupérer des paramètres utilisateurs
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim explorer As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Pre-test sequence: common tasks, then a check that an Outlook explorer exists, then
            ' activation of the application, then final tasks.
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            result = My.Component.PreTest.hasExplorer()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return result
            End If

            ' Activation happens only after hasExplorer has returned Ok, and it is called with the
            ' flag set to False.
            My.Component.ApplicationManager.Activate(False)

            result = My.Component.PreTest.FinalTasks
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

        Catch wex As WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception

            Dim outputException As New WindowsApplicationException("Une erreur est survenue durant la phase de" & _
                                                                   " pré-test de la classe : " & _
                                                                   Me.GetType.ToString, ex)
            outputException.ErrorNumber = enuExceptionNumber.AU7x6216_PreTest_Error
            Trace.TraceError("Error : " & outputException.ToString)
            TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw outputException
        End Try

        TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

#End Region
#Region "Phase de test"

    'Le test permet de calculer le score obtenu sur l'AU
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Result is ByRef, so the caller's variable is replaced by this fresh instance before any
        ' check runs. This holds even if an exception is thrown afterwards.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Dim dialogBoxesToTest() As String
        Dim hwndDialogBoxesName As IntPtr
        Dim hwndtemp As IntPtr
        Dim ListeHwndDialogBox As List(Of IntPtr)
        Dim foundValidateTab As Boolean
        Try

            'Récupération des valeurs attendues
            dialogBoxesToTest = My.Component.Resources.AuResources.GetStringValue("var_dialogboxnames").Split(";"c)

            'Récupération du Handle de la DialogBox et de ses champs
            hwndDialogBoxesName = dialogBox.findHwndWindow(dialogBoxesToTest(0), "#32770")

            ListeHwndDialogBox = dialogBox.GetChildWindows(hwndDialogBoxesName, False)

            foundValidateTab = False
            ' Sets the flag when any child is itself a dialog-class window, is visible, and has
            ' text containing the expected tab name. The loop does not stop at the first match,
            ' but further matches leave the flag True.
            For Each hwndtemp In ListeHwndDialogBox
                If "#32770".Equals(dialogBox.getWindowClassName(hwndtemp)) AndAlso dialogBox.IsWindowVisibleHwnd(hwndtemp) AndAlso dialogBox.GetText(hwndtemp).Contains(My.Component.Resources.AuResources.GetStringValue("var_tab_name")) Then
                    foundValidateTab = True
                End If
            Next

            ' Outcomes are checked in a fixed order. No dialog found gives 0 with message A. A
            ' dialog without the visible expected tab gives 0 with message B. Otherwise the score
            ' is 100. Example: the dialog is open on another tab, so the score is 0 with
            ' Html_Response_B.
            If hwndDialogBoxesName.ToInt32 = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf foundValidateTab = False Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                ' The success case does not return here. It falls through to the Ok returned at
                ' the end of the method.
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone

            End If

        Catch wex As WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception

            Dim outputException As New WindowsApplicationException("Une erreur est survenue durant la phase" & _
                                                                   " du test de la classe : " & _
                                                                   Me.GetType.ToString, ex)
            outputException.ErrorNumber = enuExceptionNumber.AU7x6216_Test_Error
            Trace.TraceError("Error : " & outputException.ToString)
            TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw outputException
        End Try

        TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' Test builds its own Ok state instead of returning the base class result.
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "Phase de testcomplete"
    'TestComplete permet l'affectation des consignes, la fermeture des applications, la suppression de fichiers temporaires et le basculement avec les autres AU
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' If CommonTasks is not Ok, registry values are restored before returning, except for
            ' ShowDialogAndWaitForManualAction. In that case nothing is restored and user
            ' parameters are never restored on this path.
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If result.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return result
            End If

            ' On the success path, user parameters are restored first and then registry values,
            ' both from the instance filled in PreInit. FinalTasks then receives the component
            ' paths.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            My.Component.TestComplete.FinalTasks(Me.Paths)

        Catch wex As WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception

            Dim outputException As New WindowsApplicationException("Une erreur est survenue durant la phase" & _
                                                                   " du testcomplete de la classe : " & _
                                                                   Me.GetType.ToString, ex)
            outputException.ErrorNumber = enuExceptionNumber.AU7x6216_TestComplete_Error
            Trace.TraceError("Error : " & outputException.ToString)
            TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw outputException
        End Try

        TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' After cleanup succeeds, the ready state returned comes from the base class TestComplete.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
