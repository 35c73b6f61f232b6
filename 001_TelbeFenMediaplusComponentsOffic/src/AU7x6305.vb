' Runs one graded Outlook exercise through the host's assigned-unit phases: PreInit prepares
' Outlook and shows the calendar, Init finishes setup, PreTest requires an item tagged JALRALOR in
' the default calendar, Test scores the learner, and TestComplete cleans up. userParameters
' carries saved registry and user settings from PreInit to TestComplete, so the same instance must
' live across those phases. Test calls IsAppointmentSelected before isMemoSelected because the
' first one stores the appointment's inspector in itemInspector and the second one reads it. Each
' phase rethrows a WindowsApplicationException unchanged and wraps any other exception in one that
' carries that phase's number from enuExceptionNumber.
#Region "Imports"

Imports Microsoft.Office.Core
Imports O = Microsoft.Office.Interop
Imports Word = Microsoft.Office.Interop.Word
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports System.Windows.Forms

Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools

#End Region

Friend Class AU7x6305
    Inherits AssignedUnitModel

#Region "Enums"

    ''' <summary>
    ''' Error numbers are consecutive, one for each override plus one for IsAppointmentSelected, and
    ''' each is set on the wrapping exception so a caller can tell which step failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x6305_PreInit_Error = 42506698
        AU7x6305_Init_Error = 42506699
        AU7x6305_InitComplete_Error = 42506700
        AU7x6305_PreTest_Error = 42506701
        AU7x6305_Test_Error = 42506702
        AU7x6305_TestComplete_Error = 42506703
        AU7x6305_IsAppointmentSelected_Error = 42506704
    End Enum

#End Region

#Region "Members"

    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit, then handed back to
    ''' RestoreParamUser and RestoreRegistryValues in TestComplete.
    ''' </summary>
    Private userParameters As New UserParameters
    Private jalralorManager As New JalralorFolderManager
    Private common As New Tools.Common
    Private dialogBox As New DialogBox
    Private entryId As String = String.Empty
    ''' <summary>
    ''' Holds the inspector of the first selected appointment with the JALRALOR property; only a
    ''' match in IsAppointmentSelected assigns it, and it stays Nothing until one is found.
    ''' </summary>
    Private itemInspector As Object = Nothing

#End Region

#Region " Methods Override "

#Region "Properties"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base property with the Outlook component's Paths type; the setter stores into
    ''' the base and the getter casts back, so a base value of any other type makes CType throw
    ''' InvalidCastException.
    ''' </summary>
    Protected Overloads Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)
            MyBase.Paths = value
        End Set
        Get
            Return CType(MyBase.Paths, Component.Paths)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Checks run in a fixed order, and the first non-Ok ReadyState is returned at once, so later
    ''' steps are skipped; for example, a failed printer check means the application is never
    ''' started and the calendar is not shown; MyBase.PreInit is reached only when every check
    ''' passes.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim readyState As Base.AssignedUnit.ReadyState

            'appel de la fonction de pré-initialisation de l'ai
            readyState = My.Component.PreInit.initAU(Me.Resources)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            'appel de la fonction de vérification que l'application est valide (fermeture de la message box "avertissement du lancement ...en boucle"
            readyState = My.Component.PreInit.IsValidApplication()
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            'appel de la fonction de vérification si la boite de dialogue est bien fermée
            readyState = My.Component.PreInit.IsDialogBoxClosed()
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            'appel de la fonction de sauvegarde des valeurs de la base de registre
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'appel de la fonction de verification de l'existance d'une imprimante
            readyState = My.Component.ApplicationManager.IsPrinterExist()
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            'validation de l'application et démarage
            readyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            'verification que l'utilisateur utilise le compte attendu
            readyState = My.Component.PreInit.isCorrectAccount()
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If
            'sauvegarde des paramétres utilisateur
            My.Component.PreInit.SaveParamUser(userParameters)

            'on affiche la vue de base du calendrier
            common.displayExplorer(O.Outlook.OlDefaultFolders.olFolderCalendar, O.Outlook.OlWindowState.olMaximized)

            'finalisation de la pre initialisation
            readyState = My.Component.PreInit.FinalTasks()
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6305_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' After CommonTasks succeeds, this fills a folder descriptor from Paths, redisplays the active
    ''' explorer's folder and runs FinalTasks, whose result is not examined, so Init goes on to
    ''' MyBase.Init whatever FinalTasks returns.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim jalralorFolder As O.Outlook.MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim fileInfosList As Base.Component.FileInfos
        Dim dossEleves As Base.Component.FolderInfos
        Dim dossierEleveCopie As Base.Component.FolderInfos

        Try
            Dim readyState As Base.AssignedUnit.ReadyState

            readyState = My.Component.Init.CommonTasks()
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return readyState
            End If

            dossEleves = New Base.Component.FolderInfos
            dossEleves.SourceFolder = Paths.SourceFilePath
            dossEleves.DestinationFolder = Paths.Workingfolder

            ' ActiveExplorer() returns Nothing when Outlook has no explorer window; the resulting
            ' exception is wrapped under the Init error number.
            common.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer().CurrentFolder)

            'finalisation de la initialisation (fermeture des pub-info , maximisation de la fenetre outlook, chargement des pub_info)
            My.Component.Init.FinalTasks()
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6305_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            dossEleves = Nothing
            fileInfosList = Nothing
            dossierEleveCopie = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Repeats the printer check, then requires a current explorer view before bringing the
    ''' application forward and searching the calendar, and delegates to MyBase.PreTest only when
    ''' all checks return Ok.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim jalralorFolder As O.Outlook.MAPIFolder = Nothing
        Dim appointmentItem As O.Outlook.AppointmentItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim readyState As Base.AssignedUnit.ReadyState

            'verification de l'existance d'une imprimante
            readyState = My.Component.ApplicationManager.IsPrinterExist()
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            readyState = My.Component.PreTest.CommonTasks()
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            'on controle qu'une vue est en cours
            readyState = My.Component.PreTest.hasExplorer()
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            My.Component.ApplicationManager.Activate(False)

            'on verifie la presence de l'element dans le calendrier
            readyState = My.Component.PreTest.hasCorrectItemInFolder("JALRALOR", My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(O.Outlook.OlDefaultFolders.olFolderCalendar), False)
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            readyState = My.Component.PreTest.FinalTasks()
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6305_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' result is always replaced with a new Result, and the score is 0 or 100 with no partial
    ''' credit; a wrong answer still returns Ok, so the host sees a score rather than an error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim bookmark_A As String = String.Empty
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New Result()

        Try
            ' This check must come first because it sets itemInspector; for example, if the
            ' learner selected the JALRALOR appointment but not the memo print style, this passes
            ' and the next check gives score 0 with Html_Response_A.
            If Not IsAppointmentSelected() Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            If Not isMemoSelected() Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6305_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up in order: common tasks, user settings, open item, appointment, view, then
    ''' registry, and only then the final tasks that receive Paths.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim appointmentItem As O.Outlook.AppointmentItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim readyState As Base.AssignedUnit.ReadyState

            'realisation des taches communes
            readyState = My.Component.TestComplete.CommonTasks()
            If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the state is ShowDialogAndWaitForManualAction, the registry is left
                ' untouched; every other failure restores it before returning, and that early
                ' return skips all later cleanup.
                If readyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return readyState
            End If

            'changement des paramétres de l'utilisateur 
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' If an inspector is still showing the JALRALOR appointment, it is closed with olSave
            ' so its edits are written before the item is looked up and deleted.
            appointmentItem = CType(common.getObjectTaggedFromInspector("JALRALOR", O.Outlook.OlItemType.olAppointmentItem), O.Outlook.AppointmentItem)
            If Not appointmentItem Is Nothing Then
                appointmentItem.Close(O.Outlook.OlInspectorClose.olSave)
            End If

            'suppression du rendez vous
            appointmentItem = CType(common.getItemFromId(entryId, My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(O.Outlook.OlDefaultFolders.olFolderDrafts).StoreID), O.Outlook.AppointmentItem)
            jalralorManager.deleteCompleteItem(appointmentItem, "JALRALORAppointment305")

            'suppression de la vue
            jalralorManager.deleteJalralorView(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(O.Outlook.OlDefaultFolders.olFolderCalendar))

            ' Restauration des paramétres par defaut de l'utilisateur 
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            My.Component.TestComplete.FinalTasks(Paths)
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6305_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Tools "

    ''' <summary>
    ''' True only when the active folder is the default calendar and the selection holds an
    ''' appointment carrying the JALRALOR user property.
    ''' </summary>
    Private Function IsAppointmentSelected() As Boolean
        Dim i As Integer
        TraceHelp.DebutTrace(Me.GetType().ToString(), "IsAppointmentSelected")
        Try
            ' Folder paths are compared after ToLower, so a difference only in letter case still
            ' counts as the calendar.
            If My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.FolderPath.ToLower() <> CType(My.Component.ApplicationManager.Application.GetNamespace("MAPI"), O.Outlook.NameSpace).GetDefaultFolder(O.Outlook.OlDefaultFolders.olFolderCalendar).FolderPath.ToLower() Then
                Return False
            End If
            If My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Count = 0 Then
                Return False
            End If
            ' Outlook's Selection collection starts at 1, which is why the loop runs from 1 to
            ' Count; for example, with a mail at index 1 and a tagged appointment at index 2, the
            ' mail is skipped and index 2 returns True.
            For i = 1 To My.Component.ApplicationManager.Application.ActiveExplorer.Selection.Count Step 1
                If TypeOf My.Component.ApplicationManager.Application.ActiveExplorer.Selection(i) Is O.Outlook.AppointmentItem Then
                    ' Only appointments carrying the JALRALOR property count. The first match
                    ' wins, and its inspector is kept for the memo check.
                    If CType(My.Component.ApplicationManager.Application.ActiveExplorer.Selection(i), O.Outlook.AppointmentItem).UserProperties.Item("JALRALOR") IsNot Nothing Then
                        ' The inspector is kept for isMemoSelected, which checks the print pane of
                        ' that item window as well as the explorer's.
                        itemInspector = My.Component.ApplicationManager.Application.ActiveExplorer.Selection(i).GetInspector()
                        Return True
                    End If
                End If
            Next
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "IsAppointmentSelected")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue dans la fonction IsAppointmentSelected de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6305_IsAppointmentSelected_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "IsAppointmentSelected")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "IsAppointmentSelected")
        Return False
    End Function

    ''' <summary>
    ''' Finds the top-level window whose caption matches the explorer or inspector and whose class
    ''' is rctrl_renwnd32, then its FullpageUIHost child, then the NetUIHWND inside that, and asks
    ''' the accessible print pane whether the memo style is selected; anything that is not an
    ''' Explorer is cast to Inspector.
    ''' </summary>
    Private Function IsMemoSelectedFromObject(ByVal item As Object) As Boolean
        Dim MSOUNIPANE As Accessibility.IAccessible
        Dim mainHwnd, hwndFoundedNet As IntPtr
        Dim UIManager As New UIManager()

        TraceHelp.DebutTrace(Me.GetType.ToString, "IsMemoSelected")
        Try
            If TypeOf item Is O.Outlook.Explorer Then
                mainHwnd = dialogBox.findHwndWindow(CType(item, O.Outlook.Explorer).Caption, "rctrl_renwnd32")
            Else
                mainHwnd = dialogBox.findHwndWindow(CType(item, O.Outlook.Inspector).Caption, "rctrl_renwnd32")
            End If
            hwndFoundedNet = dialogBox.getHwndWindow(String.Empty, "FullpageUIHost", False, mainHwnd.ToInt32)

            hwndFoundedNet = dialogBox.getHwndWindow(String.Empty, "NetUIHWND", False, hwndFoundedNet.ToInt32)

            MSOUNIPANE = UIManager.getAccPrintPane(hwndFoundedNet)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsMemoSelected")
            Return UIManager.isMemoPrintSelected(MSOUNIPANE)
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "IsMemoSelected")
        Finally
            UIManager = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The memo style counts as selected if either print pane shows it: the explorer's pane is
    ''' always checked, and the inspector's pane only when an inspector was stored and still
    ''' responds; for example, explorer False and inspector True gives True.
    ''' </summary>
    Private Function isMemoSelected() As Boolean
        Dim selectedInExplorer As Boolean = False
        Dim selectedInInspector As Boolean = False

        selectedInExplorer = IsMemoSelectedFromObject(My.Component.ApplicationManager.Application.ActiveExplorer())

        ' AndAlso skips the responsiveness probe when no tagged appointment was found.
        If itemInspector IsNot Nothing AndAlso isItemInspectorOpened() = True Then
            selectedInInspector = IsMemoSelectedFromObject(itemInspector)
        End If

        ' si la selection dans aucun des emplacements retourne false alors la mémo n'est pas selectionnée (inspector ou explorer)
        If (selectedInExplorer = False And selectedInInspector = False) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reading WindowState serves as a liveness probe: if the inspector has been closed or
    ''' released, or is not an Inspector, the call throws and the function returns False; the value
    ''' itself is discarded.
    ''' </summary>
    Private Function isItemInspectorOpened() As Boolean
        Try
            ' on teste si un objet est valide en utilisant la propriété windowState
            Dim windowState As Long = CInt(CType(itemInspector, O.Outlook.Inspector).WindowState)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

End Class
