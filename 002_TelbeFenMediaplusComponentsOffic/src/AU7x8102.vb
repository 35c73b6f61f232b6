' Runs one assessed Outlook exercise in phases: PreInit checks the environment, saves registry and
' user settings and opens the Inbox maximized, and InitComplete records whether the reading pane
' was visible, hides it and remembers the current view name. PreTest then checks that the user is
' still in that same Inbox table view, and Test scores 100 only if the reading pane is visible
' again. TestComplete puts the saved reading pane, user parameters and registry values back. The
' userParameters and initCurrentViewName fields carry state between phases, so InitComplete must
' run before PreTest, Test and TestComplete.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component
Imports Microsoft.Office.Interop.Outlook
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit

Friend Class AU7x8102
    Inherits AssignedUnitModel

#Region " Class Variables "

    ''' <summary>
    ''' Filled in PreInit by saveRegistryValues and saveParamUser, and in InitComplete with
    ''' readingPane. TestComplete and restoreReadingPane read it back to restore the user's
    ''' settings.
    ''' </summary>
    Dim userParameters As UserParameters = New UserParameters
    Dim jalralorManager As JalralorFolderManager = New JalralorFolderManager
    ''' <summary>
    ''' Outlook display helpers: displayExplorer, displayFolder, getCurrentDefaultFolder and
    ''' restoreDefaultFolder.
    ''' </summary>
    Private common As Tools.Common = New Tools.Common
    ''' <summary>
    ''' Set in InitComplete once the reading pane is hidden. PreTest passes it to
    ''' isCurrentViewActive, so it is Nothing until InitComplete has run.
    ''' </summary>
    Dim initCurrentViewName As String

#End Region

#Region "Constructor"


#End Region

#Region "Guid"
    Public Overrides ReadOnly Property Guid As Guid
        Get
        End Get
    End Property
#End Region


#Region "Properties"

    ''' <summary>
    ''' Retypes the base Paths as Component.Paths. The getter uses CType, so it throws
    ''' InvalidCastException if the base holds a Paths object of another type.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return CType(MyBase.Paths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region "Methods"

#Region "PREINIT"

    ''' <summary>
    ''' Each check returns its non-OK ReadyState at once and skips the remaining steps.
    ''' MyBase.PreInit is reached only when every check passes.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Initialise les resources
            Dim result As ReadyState = My.Component.PreInit.initAU(resources)
            If result.ReadyState <> ReadyState.EnuReadyState.OK Then
                Return result
            End If

            'Contrôles à effectuer lors du PreInit
            result = My.Component.PreInit.isValidApplication
            If result.ReadyState <> ReadyState.EnuReadyState.OK Then
                Return result
            End If

            result = My.Component.PreInit.isDialogBoxClosed
            If result.ReadyState <> ReadyState.EnuReadyState.OK Then
                Return result
            End If

            'SAVE REGISTRY VALUES
            My.Component.PreInit.saveRegistryValues(userParameters)

            'COMMON TASKS
            result = My.Component.PreInit.commonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If result.ReadyState <> ReadyState.EnuReadyState.OK Then
                Return result
            End If

            result = My.Component.PreInit.isCorrectAccount()
            If result.ReadyState <> ReadyState.EnuReadyState.OK Then
                Return result
            End If

            'SAVE USER PARAMETERS
            My.Component.PreInit.saveParamUser(userParameters)

            ' Opens the Inbox in a maximized explorer so the exercise starts from the folder that
            ' later phases check.
            common.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)

            result = My.Component.PreInit.FinalTasks
            If result.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

        Catch exAU As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            Dim exAU As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exAU.ErrorNumber = enuExceptionNumber.AU7x8102_PreInit_Error
            Trace.TraceError("Error : " & exAU.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exAU

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function

#End Region

#Region "INIT"

    ''' <summary>
    ''' If CommonTasks is not OK, its ReadyState is returned; otherwise the Inbox is displayed and
    ''' the base Init result is returned.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            'COMMON TASKS
            Dim result As ReadyState = My.Component.Init.CommonTasks
            If result.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return result
            End If

            Dim folderInfos As New Client.Plugin.Base.Component.FolderInfos
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.Workingfolder
            ' Shows the Inbox in the explorer, resolved through the MAPI namespace default folder.
            common.displayFolder(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox))

            My.Component.Init.FinalTasks()

        Catch exAU As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim exAU As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exAU.ErrorNumber = enuExceptionNumber.AU7x8102_Init_Error
            Trace.TraceError("Error : " & exAU.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exAU

        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "INITCOMPLETE"

    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            'COMMON TASKS
            Dim result As ReadyState = My.Component.InitComplete.CommonTasks
            If result.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If

            'Recupereation valeur du volet lecture
            userParameters.readingPane = My.Component.ApplicationManager.Application.ActiveExplorer.IsPaneVisible(OlPane.olPreview)
            ' The pane is hidden only if it was shown; the exercise is for the user to turn it
            ' back on.
            If userParameters.readingPane Then
                My.Component.ApplicationManager.Application.ActiveExplorer.ShowPane(OlPane.olPreview, False)
            End If



            ' Read after the pane change, from the active explorer's current folder. PreTest
            ' requires this same view to still be active.
            initCurrentViewName = My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.CurrentView.Name
            result = My.Component.InitComplete.FinalTasks(True)
            If result.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If

        Catch exAU As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim exAU As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exAU.ErrorNumber = enuExceptionNumber.AU7x8102_InitComplete_Error
            Trace.TraceError("Error : " & exAU.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exAU

        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region "PRETEST"

    ''' <summary>
    ''' Confirms the user is still where the exercise expects before Test runs: an explorer exists,
    ''' it shows mail items, the Inbox is active and the saved view is still in use. The first
    ''' failing check's ReadyState is returned.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'COMMON TASKS
            Dim result As ReadyState = My.Component.PreTest.CommonTasks
            If result.ReadyState <> ReadyState.EnuReadyState.OK Then
                Return result
            End If

            result = My.Component.PreTest.hasExplorer
            If result.ReadyState <> ReadyState.EnuReadyState.OK Then
                Return result
            End If

            My.Component.ApplicationManager.Activate(False)

            ' Requires the active explorer to hold mail items; a calendar or contacts folder fails
            ' here.
            result = My.Component.PreTest.hasCorrectExplorer(My.Component.ApplicationManager.Application.ActiveExplorer, OlItemType.olMailItem)
            If result.ReadyState <> ReadyState.EnuReadyState.OK Then
                Return result
            End If

            result = My.Component.PreTest.isFolderActive(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox))
            If result.ReadyState <> ReadyState.EnuReadyState.OK Then
                Return result
            End If

            ' Besides matching the name saved in InitComplete, the view must be a table view.
            result = My.Component.PreTest.isCurrentViewActive(initCurrentViewName, OlViewType.olTableView, My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox))
            If result.ReadyState <> ReadyState.EnuReadyState.OK Then
                Return result
            End If

            'Final tasks
            result = My.Component.PreTest.FinalTasks

            If result.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

        Catch exAU As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim exAU As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exAU.ErrorNumber = enuExceptionNumber.AU7x8102_PreTest_Error
            Trace.TraceError("Error : " & exAU.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exAU

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region


#Region "TEST"

    ''' <summary>
    ''' Scoring is binary and depends only on the preview pane in the active explorer. Example: pane
    ''' hidden gives Score 0 and the message stored under the "Html_Response_SRF" resource key; pane
    ''' shown gives Score 100 and HtmlWellDone.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The ByRef result is replaced first, so the caller never keeps a score from an earlier
        ' call.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            'Vérifier que le volet de lecture est bien affiché
            If Not My.Component.ApplicationManager.Application.ActiveExplorer.IsPaneVisible(OlPane.olPreview) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                ' A failed exercise still returns OK; the failure is carried by the score, not by
                ' the ReadyState.
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            End If

            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone


        Catch exAU As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception

            Dim exAU As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exAU.ErrorNumber = enuExceptionNumber.AU7x8102_Test_Error
            Trace.TraceError("Error : " & exAU.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exAU
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")


        Return New ReadyState(ReadyState.EnuReadyState.OK)

    End Function

#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Restores the user's environment. The order is user parameters, then the reading pane, then
    ''' registry values, then FinalTasks with Paths.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim result As ReadyState = My.Component.TestComplete.CommonTasks
            If result.ReadyState <> ReadyState.EnuReadyState.OK Then
                ' Registry values are restored on any non-OK result except
                ' ShowDialogAndWaitForManualAction, where they are left as they are.
                If result.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.restoreRegistryValues(userParameters)
                End If
                Return result
            End If

            My.Component.TestComplete.restoreParamUser(userParameters)

            ' restoreReadingPane relies on ActiveExplorer, so it is skipped when Outlook has no
            ' explorer open.
            If My.Component.ApplicationManager.Application.Explorers.Count > 0 Then
                Call restoreReadingPane()
            End If

            My.Component.TestComplete.restoreRegistryValues(userParameters)

            'COMMON TASKS
            result = My.Component.TestComplete.FinalTasks(Paths)
            If result.ReadyState <> ReadyState.EnuReadyState.OK Then
                Return result
            End If

        Catch exAU As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim exAU As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exAU.ErrorNumber = enuExceptionNumber.AU7x8102_TestComplete_Error
            Trace.TraceError("Error : " & exAU.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exAU

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Puts the reading pane back to the state saved in InitComplete. If the active explorer is not
    ''' on the Inbox, a temporary Inbox explorer is opened, the pane is set there, the default
    ''' folder is restored and that explorer is closed.
    ''' </summary>
    Sub restoreReadingPane()
        TraceHelp.DebutTrace(Me.GetType.ToString, "restoreReadingPane")

        Dim tmpExp As Explorer = Nothing
        Dim tmpDisp As Boolean = False
        Try

            ' Compares the default folder type of the active explorer's current folder with the
            ' Inbox to decide whether a temporary explorer is needed.
            If common.getCurrentDefaultFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder) <> OlDefaultFolders.olFolderInbox Then

                tmpExp = My.Component.ApplicationManager.Application.Explorers.Add(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox), OlFolderDisplayMode.olFolderDisplayNormal)
                ' Marks the explorer as created here, so that only this explorer is closed and the
                ' user's own active explorer stays open.
                tmpDisp = True
            Else

                tmpExp = My.Component.ApplicationManager.Application.ActiveExplorer

            End If

            ' ShowPane is called only when the current visibility differs from the saved value.
            If userParameters.readingPane <> tmpExp.IsPaneVisible(OlPane.olPreview) Then
                tmpExp.ShowPane(OlPane.olPreview, userParameters.readingPane)

            End If

            If tmpDisp Then
                common.restoreDefaultFolder(userParameters)
                tmpExp.Close()
            End If
        Catch exAU As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "restoreReadingPane")
            Throw
        Catch ex As Exception

            Dim exAU As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la procédure restoreReadingPane de la classe : " & Me.GetType.ToString, ex)
            exAU.ErrorNumber = enuExceptionNumber.AU7x8102_restoreReadingPane_Error
            Trace.TraceError("Error : " & exAU.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "restoreReadingPane")
            Throw exAU

        Finally
            ' Drops the explorer reference on every path, including after an exception.
            tmpExp = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "restoreReadingPane")
    End Sub
#End Region

#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Error numbers start at 74541626 for PreInit and then rise by one in declaration order.
    ''' Example: Init is 74541627, Test is 74541630 and restoreReadingPane is 74541632. Inserting a
    ''' member in the middle shifts every number after it.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU7x8102_PreInit_Error = 74541626
        AU7x8102_Init_Error
        AU7x8102_InitComplete_Error
        AU7x8102_PreTest_Error
        AU7x8102_Test_Error
        AU7x8102_TestComplete_Error
        AU7x8102_restoreReadingPane_Error
    End Enum

#End Region

End Class
