' Runs an Outlook-based check as an assigned unit through the PreInit, Init, InitComplete,
' PreTest, Test and TestComplete phases, each delegating its work to the matching My.Component
' helper. A phase stops at the first helper that returns a ReadyState other than Ok and hands that
' state back. When every step succeeds, Test returns a fresh Ok state and the other phases return
' the base class result. PreInit stores registry values and user parameters in
' savedUserParameters, and TestComplete restores them from there. The nested ResourceManager holds
' the detected account type, which Test and HtmlQuery read to switch to the no-account messages.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Core

Friend Class AU7x8402
    Inherits AssignedUnitModel

#Region " Enumerateurs "

    ''' <summary>
    ''' Error numbers, one per phase, with consecutive values. Each phase assigns its own number to
    ''' the wrapped exception in its generic catch block, so a logged error shows which phase
    ''' failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x8402_PreInit_Error = 74541975
        AU7x8402_Init_Error = 74541976
        AU7x8402_InitComplete_Error = 74541977
        AU7x8402_PreTest_Error = 74541978
        AU7x8402_Test_Error = 74541979
        AU7x8402_TestComplete_Error = 74541980
    End Enum

#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member instead of overriding it, so a call through a base-typed
    ''' reference reaches MyBase.Paths directly. Both accessors read and write the same base
    ''' storage.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return MyBase.Paths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property
#End Region

#Region " Variables "

    'déclaration paramutilisateur
    Private savedUserParameters As New UserParameters
    Private jalralorManager As New JalralorFolderManager
    ''' <summary>
    ''' Used to read the current account type and to bring Outlook's explorer and folders to the
    ''' screen.
    ''' </summary>
    Private commonHelper As New Tools.Common
    ''' <summary>
    ''' Used only by Test to locate the options dialog, its tab and the tab's visibility through
    ''' window handles.
    ''' </summary>
    Private dialogBoxHelper As New DialogBox

#End Region

#Region " Implementation de AssignedUnit.PreInit "

    ''' <summary>
    ''' Runs a chain of gates: resources, application version, closed options dialog, common tasks,
    ''' and the account check. Registry values are saved before the common tasks and user parameters
    ''' after the account check, so TestComplete can undo both.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            ' Initialisation de la ressource
            Dim myReadyState As ReadyState = My.Component.PreInit.initAU(Resources)
            ' Resources must initialise before anything else, because the later checks and
            ' messages depend on them. A non-Ok state is returned as is, and no later step runs.
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return myReadyState
            End If

            ' Vérification de la bonne version de l'application
            myReadyState = My.Component.PreInit.IsValidApplication
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return myReadyState
            End If

            'Vérification de la boite de dialogue d'options (No-Test)
            myReadyState = My.Component.PreInit.IsDialogBoxClosed
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return myReadyState
            End If

            ' sauvegarde des entrees de registre
            My.Component.PreInit.SaveRegistryValues(savedUserParameters)

            ' Mise en commun des initialisations
            myReadyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            ' By this point the registry values are already in savedUserParameters, so a failure
            ' here still leaves them stored.
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return myReadyState
            End If

            ' Ouverture du compte Exchange
            myReadyState = My.Component.PreInit.isCorrectAccount
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return myReadyState
            End If
            ' Records the account type on the nested ResourceManager for Test and HtmlQuery. If
            ' SetResource has not created that manager, the cast or member access throws, and the
            ' generic catch wraps it as AU7x8402_PreInit_Error.
            CType(pioResources, ResourceManager).DefaultStoreType = commonHelper.getCurrentAccountType()

            'sauvegarde des paramètres utilisateurs
            My.Component.PreInit.SaveParamUser(savedUserParameters)

            'affichage de la messagerie
            commonHelper.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            ' Fin de prebuild
            myReadyState = My.Component.PreInit.FinalTasks
            ' Of the early returns in this method, only this one closes the trace before
            ' returning.
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return myReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

            ' A WindowsApplicationException is rethrown with Throw, which keeps its stack trace
            ' and its own ErrorNumber.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception

            ' Any other exception is wrapped with the original kept as the inner exception. The
            ' wrapper is tagged with this phase's number, logged through Trace.TraceError, and
            ' then thrown.
            Dim iBaseException As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            iBaseException.ErrorNumber = enuExceptionNumber.AU7x8402_PreInit_Error
            Trace.TraceError("Error : " & iBaseException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw iBaseException

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every gate returned Ok, so the base class decides the final state.
        Return MyBase.PreInit()

    End Function

#End Region

#Region " Implementation de AssignedUnit.Init "

    ''' <summary>
    ''' After the shared init tasks succeed, shows the current folder of Outlook's active explorer.
    ''' The application object is cast to the Outlook interop interfaces to reach ActiveExplorer.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            ' Tâches mises en commun
            Dim myReadyState As ReadyState = My.Component.Init.CommonTasks()
            ' A non-Ok state from the shared tasks ends the phase before Outlook's explorer is
            ' touched.
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return myReadyState
            End If

            'initialiser le componant des fichiers/dossiers
            Dim folderinfos As New Client.Plugin.Base.Component.FolderInfos
            folderinfos.SourceFolder = Paths.SourceFilePath
            folderinfos.DestinationFolder = Paths.Workingfolder

            'affichage de la boite de réception
            commonHelper.displayFolder(CType(CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Outlook._Application).ActiveExplorer(), Microsoft.Office.Interop.Outlook._Explorer).CurrentFolder())

            My.Component.Init.FinalTasks()

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception

            Dim iBaseException As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            iBaseException.ErrorNumber = enuExceptionNumber.AU7x8402_Init_Error
            Trace.TraceError("Error : " & iBaseException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw iBaseException

        Finally

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region " Implementation de AssignedUnit.InitComplete "

    ''' <summary>
    ''' Runs the shared completion tasks, then FinalTasks with True. Either step can end the phase
    ''' with its own non-Ok state.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' Tâches mises en commun
            Dim myReadyState As ReadyState = My.Component.InitComplete.CommonTasks()
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return myReadyState
            End If

            ' Fin du initComplete
            myReadyState = My.Component.InitComplete.FinalTasks(True)
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return myReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception

            Dim iBaseException As New WindowsApplicationException( _
             "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            iBaseException.ErrorNumber = enuExceptionNumber.AU7x8402_InitComplete_Error
            Trace.TraceError("Error : " & iBaseException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw iBaseException

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region " Implementation de AssignedUnit.PreTest "

    ''' <summary>
    ''' Checks that an explorer is open, refreshes the account type and activates the Outlook window
    ''' before the final tasks run.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            ' Tâches mises en commun
            Dim myReadyState As ReadyState = My.Component.PreTest.CommonTasks()
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return myReadyState
            End If

            'vérifier si le explorer est ouvert
            myReadyState = My.Component.PreTest.hasExplorer
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return myReadyState
            End If
            ' Reads the account type again so that Test sees the account as it is now, not as it
            ' was when PreInit recorded it.
            CType(pioResources, ResourceManager).DefaultStoreType = commonHelper.getCurrentAccountType()

            'activer a fenetre outlook
            My.Component.ApplicationManager.Activate(False)

            ' Fin de PreTest
            myReadyState = My.Component.PreTest.FinalTasks()
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception

            Dim iBaseException As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            iBaseException.ErrorNumber = enuExceptionNumber.AU7x8402_PreTest_Error
            Trace.TraceError("Error : " & iBaseException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw iBaseException

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region " Implementation de AssignedUnit.Test "

    ''' <summary>
    ''' Scores 100 only when the options dialog, its tab and the tab's visibility all check out. Any
    ''' failed check scores 0 and still returns Ok, so the lifecycle goes on to TestComplete.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' A fresh Result is assigned before any check, so the caller never reads a result left
        ' over from an earlier call.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            'verifier si un compte outlook est ouvert => sinon pas de test 
            If (CType(pioResources, ResourceManager).DefaultStoreType = Tools.Common.enuAccountType.None) Then
                ' With no detected account the check is skipped: score 0 and the no-account
                ' message, taken from this unit's own resource manager.
                result.Score = 0
                result.Message = pioResources.GetStringValue("Html_Response_SRF_NotAccount")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'récération du Hwnd de l'options
            Dim hwnd As IntPtr = dialogBoxHelper.getHwndWindow(My.Component.Resources.AuResources.GetStringValue("var_dialogboxnames"), True, 0, False, "")
            ' A zero handle means no window matched the names in var_dialogboxnames, so the
            ' options dialog counts as not opened and the SRF message is used.
            If hwnd.ToInt32 = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'récupération du Hwnd de la class
            Dim hwndTab As IntPtr = dialogBoxHelper.findHwndWindowEx(hwnd, My.Component.Resources.AuResources.GetStringValue("var_tabName"), "#32770")
            ' Looks under the dialog for a child of class "#32770", the standard Windows dialog
            ' class, whose title comes from var_tabName. If it is not found, the Html_Response_A
            ' message is used.
            If hwndTab.ToInt32 = 0 Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'vérifier si la fenetre est activé
            If Not dialogBoxHelper.IsWindowVisibleHwnd(hwndTab) Then
                ' A tab that exists but is hidden gets the same score and message as a missing
                ' tab, so only the visible tab counts.
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'retour de bonne realisation
            result.Score = 100
            ' Reached only after all three window checks passed.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception

            Dim iBaseException As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            iBaseException.ErrorNumber = enuExceptionNumber.AU7x8402_Test_Error
            Trace.TraceError("Error : " & iBaseException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw iBaseException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
        ' Unlike the other phases, Test returns its own Ok state and does not call the base
        ' implementation.
        Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " Implementation de AssignedUnit.TestComplete "

    ''' <summary>
    ''' Restores user parameters first and registry values second, the reverse of the order PreInit
    ''' saved them, then runs the final tasks with Paths.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            'Tâches mises en commun
            Dim myReadyState As ReadyState = My.Component.TestComplete.CommonTasks()
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' When the shared tasks fail, the registry is still restored unless the state asks
                ' for a dialog and a manual action. In that case savedUserParameters is left as it
                ' is, and user parameters are not restored on this path.
                If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(savedUserParameters)
                End If
                Return myReadyState
            End If

            'restauration des paramètres utilisateurs
            My.Component.TestComplete.RestoreParamUser(savedUserParameters)

            'restauration des entrees de la base de registre
            My.Component.TestComplete.RestoreRegistryValues(savedUserParameters)

            ' Fin du TestComplete
            myReadyState = My.Component.TestComplete.FinalTasks(Paths)
            ' Restoration has already happened at this point, so a failure in the final tasks does
            ' not leave the saved values unapplied.
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return myReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception

            Dim iBaseException As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            iBaseException.ErrorNumber = enuExceptionNumber.AU7x8402_TestComplete_Error
            Trace.TraceError("Error : " & iBaseException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw iBaseException

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#Region " Ressources "

    ''' <summary>
    ''' Creates the nested ResourceManager, keyed by this class's type name, from the given
    ''' assembly. It must run before any phase that casts pioResources to that type.
    ''' </summary>
    Public Overrides Sub SetResource(ByVal resourceAssembly As Reflection.Assembly)
        pioResources = New ResourceManager(Me.GetType().Name, resourceAssembly)
    End Sub

    ''' <summary>
    ''' Extends the base resource manager with the account type, which lets the query text and Test
    ''' switch to their no-account variants.
    ''' </summary>
    Public Class ResourceManager
        Inherits Client.Plugin.Base.V1.AssignedUnit.ResourceManager

        Sub New(ByVal typeName As String, ByVal resourceAssembly As Reflection.Assembly)
            MyBase.New(typeName, resourceAssembly)
        End Sub

        ''' <summary>
        ''' Chooses between Html_Query_NotAccount and Html_Query, depending on the account type last
        ''' stored by PreInit or PreTest.
        ''' </summary>
        Public Overrides ReadOnly Property HtmlQuery() As String
            Get
                'verifier si un compte outlook est ouvert => sinon pas de test 
                If DefaultStoreType = Tools.Common.enuAccountType.None Then
                    Return GetStringValue("Html_Query_NotAccount")
                Else
                    Return GetStringValue("Html_Query")
                End If

            End Get
        End Property

        ''' <summary>
        ''' Starts as Exchange, so until PreInit or PreTest stores the real type, HtmlQuery and Test
        ''' treat an account as present.
        ''' </summary>
        Dim stateAccount As Tools.Common.enuAccountType = Tools.Common.enuAccountType.Exchange
        Public Property DefaultStoreType() As Tools.Common.enuAccountType
            Get
                Return stateAccount
            End Get
            Set(ByVal value As Tools.Common.enuAccountType)
                stateAccount = value
            End Set
        End Property
    End Class
#End Region


End Class
