' Implements one assigned unit for Outlook that the plugin host drives through six phases:
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. Each phase returns a ReadyState.
' Each phase runs steps from My.Component in a fixed order and hands back the first checked state
' that is not Ok. All phases except Test return the base class result once their checked steps
' pass. PreInit and TestComplete share the userParameters field, which carries the saved values
' from the first phase to the last. Test grades the user by looking for an open dialog and a
' visible tab inside it. Every phase wraps any exception other than WindowsApplicationException
' with its own error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
''' <summary>
''' The overridden phases return the AssignedUnitModel implementation's state only after their own
''' steps succeed, so the base class decides the final ready state.
''' </summary>
Friend Class AU7x8216
    Inherits AssignedUnitModel

    ''' <summary>
    ''' PreInit passes this same object to SaveRegistryValues and SaveParamUser, and TestComplete
    ''' passes it to RestoreParamUser and RestoreRegistryValues. Replacing it between phases would
    ''' give the restore calls a different object from the one the save calls received.
    ''' </summary>
    Private userParameters As New UserParameters
    Private jalralorManager As New JalralorFolderManager

    ''' <summary>
    ''' Helper that brings Outlook views forward: the maximised inbox explorer in PreInit and the
    ''' active explorer's current folder in Init.
    ''' </summary>
    Private common As New Tools.Common
    ''' <summary>
    ''' Win32 window helper used only by Test to find the dialog, list its child windows and read
    ''' their class, visibility and text.
    ''' </summary>
    Private dialogBox As New DialogBox

    ''' <summary>
    ''' Numbers placed on the wrapping WindowsApplicationException, one per phase and consecutive
    ''' from PreInit to TestComplete, so a logged number tells which override failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Exception durant la phase de preinitialisation de la classe AU7x8216 - Valeur = <see cref="74541899"/>
        ''' </summary>
        AU7x8216_PreInit_Error = 74541899 'Value = 74541899 -  PreInit Class : AU7x8216

        ''' <summary>
        ''' Exception durant la phase d initalisation de la classe AU7x8216 - Valeur = <see cref="74541900"/>
        ''' </summary>
        AU7x8216_Init_Error = 74541900 'Value = 74541900 -  Init Class : AU7x8216

        ''' <summary>
        ''' Exception durant la phase d initalisation complete de la classe AU7x8216 - Valeur = <see cref="74541901"/>
        ''' </summary>
        AU7x8216_InitComplete_Error = 74541901 'Value = 74541901 -  InitComplete Class : AU7x8216
        ''' <summary>
        ''' Exception durant la phase pre test de la classe AU7x8216 - Valeur = <see cref="74541902"/>
        ''' </summary>
        AU7x8216_PreTest_Error = 74541902 'Value = 74541902-  PreTest Class : AU7x8216

        ''' <summary>
        ''' Exception durant la phase Test de la classe AU7x8216 - Valeur = <see cref="74541903"/>
        ''' </summary>
        AU7x8216_Test_Error = 74541903 'Value = 74541903-  Test Class : AU7x8216

        ''' <summary>
        ''' Exception durant la phase testcomplete de la classe AU7x8216 - Valeur = <see cref="74541904"/>
        ''' </summary>
        AU7x8216_TestComplete_Error = 74541904 'Value = 74541904-  TestComplete Class : AU7x8216

    End Enum

    ''' <summary>
    ''' Guid de l'Unité Assignée
    ''' </summary>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Both accessors forward to the base Paths. Shadows hides the base member for code typed as
    ''' AU7x8216. PreInit hands it to CommonTasks, Init reads SourceFilePath and Workingfolder from
    ''' it, and TestComplete hands it to FinalTasks.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return MyBase.Paths
        End Get
        Set(value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

    ''' <summary>
    ''' Prepares the environment before the test: loads resources, validates the application and
    ''' dialog state, saves registry and user values, checks the account, then shows the inbox.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Initialisation des ressources
            Dim Readystate As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' Each checked step returns its own state unchanged at the first non-Ok result, so
            ' later steps such as saving values never run after a failed check.
            If Readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return Readystate
            End If
            Readystate = My.Component.PreInit.IsValidApplication
            If Readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return Readystate
            End If

            Readystate = My.Component.PreInit.IsDialogBoxClosed
            If Readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return Readystate
            End If

            ' sauvegarde des parametres dans la base de registre
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' At this point userParameters has already gone to SaveRegistryValues, so a failure
            ' from here on still leaves TestComplete restoring from that same object.
            Readystate = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If Readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return Readystate
            End If

            Readystate = My.Component.PreInit.isCorrectAccount()
            If Readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return Readystate
            End If

            ' User parameters are saved only after the account check has passed, one step later
            ' than the registry values.
            My.Component.PreInit.SaveParamUser(userParameters)
            'on affiche l'inbox lors du préinit
            common.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            ' When FinalTasks is Ok, control leaves the Try and the base PreInit supplies the
            ' returned state.
            Readystate = My.Component.PreInit.FinalTasks()
            If Readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return Readystate
            End If
        Catch ex As WindowsApplicationException
            ' An already wrapped exception is rethrown with a bare Throw, keeping its own
            ' ErrorNumber and stack trace instead of taking this phase's number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the class name and the original as inner
            ' exception, numbered, logged and thrown. For example, a COM error from
            ' displayExplorer surfaces as a WindowsApplicationException with ErrorNumber 74541899.
            Dim eEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            eEx.ErrorNumber = enuExceptionNumber.AU7x8216_PreInit_Error
            Trace.TraceError("Error : " + eEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw eEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Dim Readystate As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks
            If Readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return Readystate
            End If

            Dim infoFolders As New Client.Plugin.Base.Component.FolderInfos
            infoFolders.SourceFolder = Paths.SourceFilePath
            infoFolders.DestinationFolder = Paths.Workingfolder

            ' Shows whichever folder the active Outlook explorer currently has open.
            common.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim eEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            eEx.ErrorNumber = enuExceptionNumber.AU7x8216_Init_Error
            Trace.TraceError("Error : " + eEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw eEx
        Finally
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Runs the shared completion steps, then FinalTasks with True, returning early at the first
    ''' non-Ok state.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim Readystate As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks
            If Readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return Readystate
            End If

            Readystate = My.Component.InitComplete.FinalTasks(True)
            If Readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return Readystate
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim eEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            eEx.ErrorNumber = enuExceptionNumber.AU7x8216_InitComplete_Error
            Trace.TraceError("Error : " + eEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw eEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks that Outlook has an explorer before activating the application; a non-Ok hasExplorer
    ''' result stops the phase before Activate is called.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim Readystate As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If Readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return Readystate
            End If

            Readystate = My.Component.PreTest.hasExplorer()
            If Readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return Readystate
            End If
            ' Activation happens only after both checks pass and before FinalTasks.
            My.Component.ApplicationManager.Activate(False)

            Readystate = My.Component.PreTest.FinalTasks()
            If Readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Readystate
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim eEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            eEx.ErrorNumber = enuExceptionNumber.AU7x8216_PreTest_Error
            Trace.TraceError("Error : " + eEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw eEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A new Result replaces whatever the caller passed in, so no earlier score or message can
        ' leak into this grade.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            'Recupere le tableau contenant les différentes fenêtre dont celle des options de Outlook
            Dim hWndWindow As IntPtr
            ' The resource is a semicolon separated list and only its first entry is used. For
            ' example, "X;Y" splits into two entries and the lookup uses "X"; a value without a
            ' semicolon is used whole.
            Dim dialogBoxStringTab As String() = My.Component.Resources.AuResources.GetStringValue("var_dialogboxnames").Split(";"c)
            ' Looks the window up by that name together with #32770, the standard Win32 class name
            ' for dialog boxes.
            hWndWindow = dialogBox.findHwndWindow(dialogBoxStringTab(0), "#32770")

            Dim childWindow As List(Of IntPtr) = dialogBox.GetChildWindows(hWndWindow, False)
            Dim hasTabLanguages As Boolean = False
            ' A child counts only if it is itself a #32770 dialog, is visible, and its text
            ' contains the var_tab_name resource. One match is enough, and later children never
            ' clear the flag.
            For Each child As IntPtr In childWindow
                'Fenetre non cachée contenant l'onglet "Langues"
                If "#32770".Equals(dialogBox.getWindowClassName(child)) AndAlso dialogBox.IsWindowVisibleHwnd(child) AndAlso dialogBox.GetText(child).Contains(My.Component.Resources.AuResources.GetStringValue("var_tab_name")) Then
                    hasTabLanguages = True
                End If
            Next

            ' Outcomes are checked in order. A zero handle means no dialog was found: score 0 with
            ' Html_Response_SRF. A dialog without a matching child: score 0 with Html_Response_A.
            ' Otherwise the score is 100 with HtmlWellDone. All branches report Ok, so the grade
            ' travels only in result.
            If hWndWindow.ToInt32 = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf Not hasTabLanguages Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim eEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            eEx.ErrorNumber = enuExceptionNumber.AU7x8216_Test_Error
            Trace.TraceError("Error : " + eEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw eEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Cleans up after the test by restoring what PreInit saved, then runs the final tasks with
    ''' Paths.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim Readystate As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks
            If Readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks fails, registry values are still restored unless the state is
                ' ShowDialogAndWaitForManualAction. In that case nothing is restored here and the
                ' state goes back unchanged.
                If Readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return Readystate
            End If

            ' On the normal path user parameters are restored before registry values, the reverse
            ' of PreInit, which saved registry values first and user parameters later.
            My.Component.TestComplete.RestoreParamUser(userParameters)
            ' on restaure les valeurs dans la base de registre
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            ' A non-Ok FinalTasks state is returned directly, so the base TestComplete is reached
            ' only when this step succeeds.
            Readystate = My.Component.TestComplete.FinalTasks(Paths)
            If Readystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return Readystate
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim eEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            eEx.ErrorNumber = enuExceptionNumber.AU7x8216_TestComplete_Error
            Trace.TraceError("Error : " + eEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw eEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
End Class
