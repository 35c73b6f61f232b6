' Drives one Outlook assigned-unit exercise through the base model's lifecycle: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. Each phase hands its work to the matching
' My.Component phase helper and returns the first ReadyState that is not Ok. PreInit passes the
' userParameters field to the registry and user-parameter saves, and TestComplete passes the same
' instance to the restores, so both phases must run on one object in that order. Test scores 0 or
' 100 by finding a dialog window and checking that its calendar options are visible. Unexpected
' exceptions are wrapped in a WindowsApplicationException carrying a phase-specific error number,
' while WindowsApplicationException instances pass through unchanged.
Imports System.Runtime.InteropServices
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports outlook = Microsoft.Office.Interop.Outlook
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
#Disable Warning CC002
Imports System.Net.Mail
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools.Persistence.Optimization


#Enable Warning CC002
''' <summary>
''' Class AU7x8304
''' </summary>
Friend Class AU7x8304
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per lifecycle phase, so a logged failure points
    ''' back to the phase of this class that raised it; the values run consecutively from PreInit to
    ''' TestComplete.
    ''' </summary>
    Enum enuExceptionNumber

        AU7x8304_PreInit_Error = 74541924

        AU7x8304_Init_Error = 74541925

        AU7x8304_InitComplete_Error = 74541926

        AU7x8304_PreTest_Error = 74541927

        AU7x8304_Test_Error = 74541928

        AU7x8304_TestComplete_Error = 74541929

    End Enum

    ''' <summary>
    ''' PreInit hands this instance to SaveRegistryValues and SaveParamUser, and TestComplete hands
    ''' the same instance to the matching restores, so replacing or resetting it between those
    ''' phases would break that pairing.
    ''' </summary>
    Dim userParameters As New Tools.UserParameters
    Dim jalralorManager As New Tools.JalralorFolderManager
    ''' <summary>
    ''' Outlook display helper that PreInit and Init use to bring the calendar into view.
    ''' </summary>
    Dim common As New Tools.Common
    ''' <summary>
    ''' Window-lookup helper that Test uses to find and focus the dialog it checks.
    ''' </summary>
    Dim dialogBox As New Tools.DialogBox


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the Outlook 2016 component's Paths type; the getter casts the
    ''' base value, so CType raises InvalidCastException if the base holds another Paths type, and
    ''' the setter stores straight into the base.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths
        Get
            Return CType(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
    End Property

#Region "Pre-Initialisation"

    ''' <summary>
    ''' Runs its checks in a fixed order: automation setup from Resources, application validity,
    ''' closed dialog, registry save, common tasks, account check, user-parameter save, calendar
    ''' display and final tasks. The first non-Ok ReadyState is returned as is and later steps are
    ''' skipped; only when FinalTasks also succeeds does the base PreInit result decide the outcome.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim tmpReadyState As ReadyState

            ' Init. de l'autom. et des variables globales
            tmpReadyState = My.Component.PreInit.initAU(Resources)

            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return tmpReadyState
            End If

            ' Vérification que le logiciel est compatible
            tmpReadyState = My.Component.PreInit.IsValidApplication
            ' For example, if IsValidApplication reports a non-Ok state, the dialog check, account
            ' check and both saves never run.
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return tmpReadyState
            End If

            ' check if dialogbox is closed
            tmpReadyState = My.Component.PreInit.IsDialogBoxClosed()
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return tmpReadyState
            End If

            'Save registry values
            My.Component.PreInit.SaveRegistryValues(userParameters)


            ' Ajout process
            ' Suppression dossier enclours et envoyés
            ' Suppression signature
            tmpReadyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return tmpReadyState
            End If

            'Verify if the account is the correct account
            tmpReadyState = My.Component.PreInit.isCorrectAccount()
            ' SaveRegistryValues has already run by this point, while SaveParamUser runs only
            ' after the account check passes.
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return tmpReadyState
            End If

            'Save UserParameters
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Affichage de l'onglet "calendrier" en mode plein ecran
            common.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)


            tmpReadyState = My.Component.PreInit.FinalTasks()
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return tmpReadyState
            End If

        Catch curEx As WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown with its stack intact; any other exception is wrapped below with the
            ' PreInit number and logged.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch curEx As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, curEx)
            ex.ErrorNumber = enuExceptionNumber.AU7x8304_PreInit_Error

            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw ex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every check returned Ok; the base implementation supplies the final
        ' state.
        Return MyBase.PreInit

    End Function

#End Region

#Region "Initialisation"

    ''' <summary>
    ''' Runs the common init tasks, then shows the calendar folder before the final tasks; a non-Ok
    ''' state from CommonTasks ends the phase early and skips both.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Dim tmpReadyState As ReadyState

            tmpReadyState = My.Component.Init.CommonTasks()
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return tmpReadyState
            End If


            Dim folder As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            folder.SourceFolder = Paths.SourceFilePath
            folder.DestinationFolder = Paths.Workingfolder

            ' Reaches the calendar through the MAPI namespace's default folder, the same default
            ' calendar folder that PreInit displayed maximised.
            common.displayFolder(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar))


            ' Annulation et effacement des modifications faites outlook quelconque et sauvegarde explorer pour contourner pb stockge dialogbox registre (le stockage de la dialogbox etait fait avec l'ancien explorer dofus)
            My.Component.Init.FinalTasks()

        Catch curEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch curEx As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, curEx)
            ex.ErrorNumber = enuExceptionNumber.AU7x8304_Init_Error

            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw ex
        Finally

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function


#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Two steps, each returning its non-Ok state at once; the base result is used only when both
    ''' succeed.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim tmpReadyState As ReadyState

            tmpReadyState = My.Component.InitComplete.CommonTasks()
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return tmpReadyState
            End If
            tmpReadyState = My.Component.InitComplete.FinalTasks(True)
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return tmpReadyState
            End If

        Catch curEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch curEx As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, curEx)
            ex.ErrorNumber = enuExceptionNumber.AU7x8304_InitComplete_Error

            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw ex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Requires the common tasks to succeed and an explorer window to be open before the
    ''' application is switched with Activate(False) and the final tasks run.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim tmpReadyState As ReadyState


            tmpReadyState = My.Component.PreTest.CommonTasks()
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return tmpReadyState
            End If

            ' Vérifier qu'il y a bien un explorer ouvert
            tmpReadyState = My.Component.PreTest.hasExplorer
            ' Without an open explorer the phase returns the state from hasExplorer, so Activate
            ' and FinalTasks are not called.
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return tmpReadyState
            End If


            ' Masquer le mode d'édition
            My.Component.ApplicationManager.Activate(False)


            tmpReadyState = My.Component.PreTest.FinalTasks()
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

        Catch curEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch curEx As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, curEx)
            ex.ErrorNumber = enuExceptionNumber.AU7x8304_PreTest_Error

            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw ex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' The caller's result is replaced with a new Result before anything else, so it never keeps
    ''' data from an earlier run. Scoring is all or nothing: 0 when the dialog is missing or its
    ''' calendar options are not visible, 100 otherwise, and the returned ReadyState is Ok in all
    ''' three cases.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New Result

        Try
            Dim dialoxboxhwnd As IntPtr
            ' The resource holds window titles separated by semicolons and only the first entry is
            ' searched for; a value of "A;B" splits into {"A", "B"} and the lookup uses "A".
            Dim dialogBoxNames() As String = My.Component.Resources.AuResources.GetStringValue("var_dialogboxnames").Split(Convert.ToChar(";"))
            ' Searches from the desktop window for a window with that title and the NUIDialog
            ' window class.
            dialoxboxhwnd = dialogBox.findHwndWindowEx(dialogBox.desktopWindow(), dialogBoxNames(0), "NUIDialog")

            ' A zero handle means no matching window was found, which is scored as a closed
            ' dialog.
            If dialoxboxhwnd.ToInt32 = 0 Then 'dialogbox closed
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The dialog is brought to the foreground before UIManager inspects it.
            dialogBox.setForeGroundHwnd(dialoxboxhwnd)
            Dim uimanager As New Tools.UIManager


            ' Onglet calendrier doit être affiché
            If (uimanager.isVisibleCalendarOptions(dialoxboxhwnd) = False) Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the dialog exists and its calendar options are visible.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch curEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch curEx As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, curEx)
            ex.ErrorNumber = enuExceptionNumber.AU7x8304_Test_Error

            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw ex
        Finally
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' What gets restored depends on how CommonTasks ends: on Ok, user parameters and then registry
    ''' values are restored before FinalTasks(Paths). On any other state except
    ''' ShowDialogAndWaitForManualAction, only the registry values are restored and that state is
    ''' returned.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim tmpReadyState As ReadyState

            tmpReadyState = My.Component.TestComplete.CommonTasks
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' When the state asks to show a dialog and wait for a manual action, nothing is
                ' restored and the state is returned as is.
                If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)

                End If
                Return tmpReadyState
            End If


            'Resotre Param User
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'Restore Registry values
            My.Component.TestComplete.RestoreRegistryValues(userParameters)


            ' Ajout process
            ' Suppression dossier enclours et envoyés
            ' Suppression signature
            tmpReadyState = My.Component.TestComplete.FinalTasks(Paths)
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return tmpReadyState
            End If

        Catch curEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch curEx As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, curEx)
            ex.ErrorNumber = enuExceptionNumber.AU7x8304_TestComplete_Error

            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw ex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when FinalTasks returns Ok; the base implementation supplies the final
        ' state.
        Return MyBase.TestComplete

    End Function

#End Region

End Class
