' Drives one Outlook exercise through the plugin's phase sequence (PreInit, Init, InitComplete,
' PreTest, Test and TestComplete), each overriding the base phase and delegating its checks to the
' matching My.Component helper. Most phases stop at the first helper whose ReadyState is not Ok
' and hand that state back to the caller; otherwise they fall through to the base implementation.
' PreInit saves registry values and user parameters into the userParameters field, and
' TestComplete restores them from that same object, so both phases must run on one instance. Test
' scores the exercise by whether the active explorer shows the default Sent Mail folder.
' Unexpected exceptions are wrapped with a phase-specific number from enuExceptionNumber, while a
' WindowsApplicationException passes through unchanged.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Outlook
Friend Class AU7x6101
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Holds the values captured by SaveRegistryValues and SaveParamUser in PreInit and is handed
    ''' back to the restore calls in TestComplete. Replacing it between those phases would lose what
    ''' was saved.
    ''' </summary>
    Private userParameters As Tools.UserParameters = New Tools.UserParameters()
    Private jalralorManager As Tools.JalralorFolderManager = New Tools.JalralorFolderManager()
    ''' <summary>
    ''' Helper that places Outlook windows: a maximized Inbox explorer in PreInit and the store root
    ''' folder in Init.
    ''' </summary>
    Private common As Tools.Common = New Tools.Common()

    ''' <summary>
    ''' Numbers attached to the exceptions each phase wraps, so a caught WindowsApplicationException
    ''' tells which phase of this class failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x6101_PreInit_Error = 42506876
        AU7x6101_Init_Error = 42506879
        AU7x6101_InitComplete_Error = 42506880
        AU7x6101_PreTest_Error = 42506881
        AU7x6101_Test_Error = 42506882
        AU7x6101_TestComplete_Error = 42506883
    End Enum

#Region "Public Properties"

    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property

#End Region

#Region " Protected Properties "

    ''' <summary>
    ''' Shadows the base Paths with the component-specific type. The getter casts whatever the base
    ''' holds, so CType throws InvalidCastException if some other Paths type was stored. The setter
    ''' writes through to the base, so both views share one value.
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

#Region " Public Methods "

    ''' <summary>
    ''' Checks run in a fixed order, and the first non-Ok ReadyState is returned as is. User
    ''' parameters are therefore saved only once the application is running, no dialog is open, the
    ''' common tasks have passed and the account is correct.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim state As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)

            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            '----------------------------------------------------------------------------------------------
            'Vérifie si le produit cible est bien lancé
            '----------------------------------------------------------------------------------------------
            state = My.Component.PreInit.IsValidApplication()
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            '----------------------------------------------------------------------------------------------
            'Vérifie si une boite de dialogue s'affiche. Si oui, impossible de passer la main.
            '----------------------------------------------------------------------------------------------
            state = My.Component.PreInit.IsDialogBoxClosed()
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            '----------------------------------------------------------------------------------------------
            'Sauvegarde des valeurs courantes
            '----------------------------------------------------------------------------------------------
            My.Component.PreInit.SaveRegistryValues(userParameters)

            '----------------------------------------------------------------------------------------------
            'Tâches communes PRE-initialisation
            '----------------------------------------------------------------------------------------------
            state = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If
            ' The account check sits after the common pre-init tasks and before SaveParamUser, so
            ' user parameters are captured only for an account that has passed.
            state = My.Component.PreInit.isCorrectAccount()
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            '----------------------------------------------------------------------------------------------
            'Sauvegarde des paramètres de l'utilisateur
            '----------------------------------------------------------------------------------------------
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Leaves Outlook showing the Inbox in a maximized explorer before the final pre-init
            ' tasks run.
            common.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)

            '----------------------------------------------------------------------------------------------
            'Tâches Finales
            '----------------------------------------------------------------------------------------------
            state = My.Component.PreInit.FinalTasks()
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de " &
                                                        "pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6101_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every gated check returned Ok; the base implementation then supplies
        ' the final ReadyState.
        Return MyBase.PreInit()
    End Function


    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oExplorer As MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim sourceFile As FileInfos
        Dim sourceToSynchronize As FolderInfos
        Dim destinationToSynchronize As FolderInfos
        Try
            'Gestion des tâches communes
            Dim state As AssignedUnit.ReadyState = My.Component.Init.CommonTasks()
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If


            ' Built from the component Paths, so Paths must already be set when Init runs. A
            ' Nothing Paths raises NullReferenceException here, which is then wrapped as the Init
            ' error.
            sourceToSynchronize = New FolderInfos
            sourceToSynchronize.SourceFolder = Paths.SourceFilePath
            sourceToSynchronize.DestinationFolder = Paths.Workingfolder

            ' Opens the root folder of the default MAPI store, moving the explorer from the Inbox
            ' shown in PreInit to the top of the folder tree.
            common.displayFolder(My.Component.ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.GetRootFolder)

            ' Gestion des tâches finales
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase " &
                                                        "d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6101_Init_Error

            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' These locals are cleared on every exit path, including the early return and both
            ' exception branches.
            sourceToSynchronize = Nothing
            sourceFile = Nothing
            destinationToSynchronize = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Two gated stages. The first non-Ok state from the common or final tasks is returned after
    ''' closing the trace; otherwise the base InitComplete decides the result.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Gestion des tâches communes
            Dim state As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If


            ' Gestion des tâches finales
            state = My.Component.InitComplete.FinalTasks()
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase " &
                                                        "d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6101_InitComplete_Error

            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oExplorer As MAPIFolder = Nothing
        Dim oMailItem As MailItem = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Gestion des tâches communes
            Dim state As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If


            ' Test later dereferences ActiveExplorer. If no explorer were open, that would raise
            ' an exception, wrapped there as the Test error, so this check runs before the
            ' application is activated.
            state = My.Component.PreTest.hasExplorer()
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return state
            End If

            My.Component.ApplicationManager.Activate(False)

            ' Gestion des tâches finales
            state = My.Component.PreTest.FinalTasks()
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de " &
                                                        "la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6101_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Contrôle du travail réalisée
    ''' </summary>
    ''' <param name="result">Résultat du test</param>
    ''' <returns>Return readyState</returns>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The ByRef result is replaced up front, so the caller never sees a Result left over from
        ' an earlier call, even when an exception follows.
        result = New Result

        ' Both folder paths pass through ToLower, so the comparison ignores case. With the
        ' explorer on \\Box\Sent Items and the default Sent Mail path \\box\sent items, both
        ' become \\box\sent items and the score is 100. Any other folder, such as the Inbox,
        ' scores 0.
        Try
            ' Vérifie que la fonctionnalité a été correctement réalisée
            If My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder.FolderPath.ToLower <> My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderSentMail).FolderPath.ToLower Then
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")

                ' A failed exercise is still a successful phase: the Ok state is returned, and the
                ' outcome travels only in result.Score and result.Message.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                ' The only scores set are 0 and 100, so there is no partial credit.
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du " &
                                                        "test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6101_Test_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function


    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim oExplorer As MAPIFolder = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Gestion des tâches communes
            Dim state As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If Not state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' When CommonTasks asks to show a dialog and wait for a manual action, the saved
                ' registry values stay in effect. Any other failure restores them before
                ' returning. User parameters are restored only on the path where CommonTasks
                ' succeeded.
                If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If

                Return state
            End If

            ' Restores in the reverse order of PreInit's saves: user parameters first, then
            ' registry values, both from the userParameters object filled in PreInit.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Restore valeurs registry
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            ' The final tasks receive the same Paths that PreInit passed to its common tasks and
            ' that Init read its folders from.
            My.Component.TestComplete.FinalTasks(Paths)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du " &
                                                        "testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6101_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' As in the other phases, the base TestComplete decides the returned state once every step
        ' here has completed without an exception.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
