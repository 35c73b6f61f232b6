' Runs one assigned unit through its lifecycle phases: PreInit, Init, InitComplete, PreTest, Test
' and TestComplete. Each phase calls the matching helpers under My.Component in a fixed order and
' stops at the first ReadyState that is not Ok, handing that state back to the caller. If every
' step passes, the phase returns the base class result, except Test, which returns its own Ok
' state. The userParameters field links the phases: PreInit saves values into it and TestComplete
' restores from it, so the same instance must live from the first phase to the last. Test checks
' for two dialog windows and records a score of 100 when both are found and 0 otherwise.
Option Explicit On
Option Strict On

Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component


Friend Class AU7x6214
    Inherits AssignedUnitModel

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    Protected Shadows Property Paths() As Component.Paths
        ' Pass the call on to base.Paths, over-riding the property type to my
        ' type Component.Paths
        Get
            ' DirectCast has no conversion fallback, so if the base holds a Paths of another type,
            ' this getter throws InvalidCastException. In Init, that exception is caught by the
            ' general handler and wrapped as Init_Error.
            Return DirectCast(MyBase.Paths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.Paths = value
        End Set
    End Property


#Region "Variables"
    ''' <summary>
    ''' Each phase has its own number. Only that phase's general Catch sets it, on the wrapping
    ''' exception, so a logged error number identifies the phase in which it started.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU7x6214_PreInit_Error = 42506674
        AU7x6214_Init_Error = 42506675
        AU7x6214_InitComplete_Error = 42506676
        AU7x6214_PreTest_Error = 42506677
        AU7x6214_Test_Error = 42506678
        AU7x6214_TestComplete_Error = 42506679
    End Enum
    ''' <summary>
    ''' Shared state between phases. PreInit fills it through SaveRegistryValues and SaveParamUser,
    ''' and TestComplete reads it back through RestoreParamUser and RestoreRegistryValues.
    ''' </summary>
    Private userParameters As Tools.UserParameters = New Tools.UserParameters()
    Private jalralorManager As Tools.JalralorFolderManager = New Tools.JalralorFolderManager()
    ''' <summary>
    ''' Used by PreInit and Init to show Outlook windows and folders.
    ''' </summary>
    Private common As Tools.Common = New Tools.Common()
    ''' <summary>
    ''' Used only by Test, to look up dialog window handles.
    ''' </summary>
    Private dialogBox As Tools.DialogBox = New Tools.DialogBox()

#End Region

    ''' <summary>
    ''' Pré initialisation de la classe
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Each check returns a ReadyState, and the first one that is not Ok is returned unchanged.
        ' SaveRegistryValues runs after the application and dialog checks but before CommonTasks.
        ' SaveParamUser runs only once the account check has passed.
        Try
            ' Initialize the resource manager
            myReadyState = My.Component.PreInit.initAU(Resources)
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return myReadyState

            ' Vérification Outlook
            myReadyState = My.Component.PreInit.IsValidApplication()
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return myReadyState

            ' Si une Dialog Box est déjà ouverte, on indique de la fermer
            myReadyState = My.Component.PreInit.IsDialogBoxClosed()
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return myReadyState

            ' sauvegarder les clés de Registre
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' tâches récurrentes
            myReadyState = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return myReadyState

            ' Vérification du compte
            myReadyState = My.Component.PreInit.isCorrectAccount()
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return myReadyState

            ' Runs only after isCorrectAccount has returned Ok, so user parameters are saved only
            ' for an account that passed the check.
            My.Component.PreInit.SaveParamUser(userParameters)

            ' on ouvre Outlook sur la Boite de Réception
            common.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            ' tâches récurrentes
            myReadyState = My.Component.PreInit.FinalTasks()
            ' This is the last gate of PreInit. A non-Ok result here is returned after the
            ' explorer has already been opened on the Inbox.
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return myReadyState
            End If
        Catch ex As Exceptions.WindowsApplicationException
            ' An exception of this type has already been wrapped and numbered deeper down. A bare
            ' Throw rethrows it unchanged and keeps its original stack trace, rather than wrapping
            ' it a second time.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' rethrow for debugging purpose
            Throw
        Catch ex As Exception
            ' The leaf-level catch handler handles real errors
            Dim newEx As Exceptions.WindowsApplicationException
            ' Any other exception is wrapped with the original kept as InnerException, tagged with
            ' this phase's number, and logged through Trace.TraceError before it is thrown.
            newEx = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6214_PreInit_Error
            Trace.TraceError("Error : " + newEx.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' rethrow for debugging purpose
            Throw newEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' When every step passes, the decision is left to the base class, and its ReadyState is
        ' what the caller receives.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Surcharge de l'initialisation de la classe
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myfConf As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim myFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim myFolderSource As Client.Plugin.Base.Component.FolderInfos
        Dim myFolderDestination As Client.Plugin.Base.Component.FolderInfos

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' tâches récurrentes
            Dim myReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks()
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

                Return myReadyState
            End If

            ' Paths is read through the shadowed property above, so the cast in its getter applies
            ' here too. The source file path and the working folder are copied into a new
            ' FolderInfos.
            myFolderSource = New Client.Plugin.Base.Component.FolderInfos
            myFolderSource.SourceFolder = Paths.SourceFilePath
            myFolderSource.DestinationFolder = Paths.Workingfolder

            ' Works on whatever folder the active explorer shows at this moment. Normally that is
            ' the Inbox opened in PreInit, unless the user has moved elsewhere. If Outlook has no
            ' active explorer, this access throws, and the error is wrapped as Init_Error.
            common.displayFolder(CType(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, Microsoft.Office.Interop.Outlook.MAPIFolder))

            ' tâches récurrentes
            My.Component.Init.FinalTasks()
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            ' rethrow for debugging purpose
            Throw
        Catch ex As Exception
            ' The leaf-level catch handler handles real errors
            Dim newEx As Exceptions.WindowsApplicationException
            newEx = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6214_Init_Error
            Trace.TraceError("Error : " + newEx.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            ' rethrow for debugging purpose
            Throw newEx
        Finally
            ' The Finally block runs on every exit path, including the early Return after
            ' CommonTasks and both rethrows, so these locals are always cleared.
            myFolderSource = Nothing
            myFileInfos = Nothing
            myFolderDestination = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Init ends the same way as PreInit: the base class decides the final state once the
        ' component steps have succeeded.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Surcharge de  l'initialisation complète de la classe
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Two gates run in sequence. FinalTasks runs only when CommonTasks returned Ok, and
            ' either non-Ok state is handed back as it is.
            Dim myReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

                Return myReadyState
            End If

            myReadyState = My.Component.InitComplete.FinalTasks()
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

                Return myReadyState
            End If
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            ' rethrow for debugging purpose
            Throw
        Catch ex As Exception
            ' The leaf-level catch handler handles real errors
            Dim newEx As Exceptions.WindowsApplicationException
            newEx = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6214_InitComplete_Error
            Trace.TraceError("Error : " + newEx.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            ' rethrow for debugging purpose
            Throw newEx
        Finally
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' Only reached when both CommonTasks and FinalTasks returned Ok.
        Return MyBase.InitComplete()
    End Function


    ''' <summary>
    ''' Surcharge du prétest de la classe
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myEcritureFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim myMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' tâches récurrentes
            Dim myReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return myReadyState

            ' The explorer check comes after CommonTasks, so a failure in CommonTasks is reported
            ' first, even when no explorer is open.
            myReadyState = My.Component.PreTest.hasExplorer()
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return myReadyState

            ' The application is activated only after both checks have passed and before
            ' FinalTasks, so FinalTasks runs with the application already activated.
            My.Component.ApplicationManager.Activate(False)

            myReadyState = My.Component.PreTest.FinalTasks()
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return myReadyState
            End If
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            ' rethrow for debugging purpose
            Throw
        Catch ex As Exception
            ' The leaf-level catch handler handles real errors
            Dim newEx As Exceptions.WindowsApplicationException
            newEx = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6214_PreTest_Error
            Trace.TraceError("Error : " + newEx.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            ' rethrow for debugging purpose
            Throw newEx
        Finally
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Surcharge du test de la classe
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is ByRef and replaced before the Try block, so the caller's variable already
        ' holds this new Result even if the test then throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' The resource holds a list of names separated by ";". Only the first entry, liste(0),
            ' is used below. A value without ";" yields a one-element array whose single entry is
            ' the whole string.
            Dim liste() As String = My.Component.Resources.AuResources.GetStringValue("var_dialogboxnames").Split(";"c)

            ' The window is looked up by title and by the standard dialog window class "#32770".
            ' The checks below treat a zero handle as "window not found".
            Dim lHwndGCVParent As IntPtr = dialogBox.findHwndWindow(liste(0), "#32770")                                                                                    ' On récupère les valeurs de la chaine séparée par un ;
            ' The title template's "#1" placeholder is replaced with the display name of the
            ' default Sent Items folder. For example, the template "Move to #1" with a folder
            ' named "Sent Items" searches for "Move to Sent Items". This lets the title match
            ' whatever name Outlook gives that folder.
            Dim lHwndEcritureParent As IntPtr = dialogBox.findHwndWindow(My.Component.Resources.AuResources.GetStringValue("var_dlgSentItems_Name").Replace("#1", CType(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderSentMail).Name, String)), "#32770")
            ' Fallback: if the first title template found nothing, a second template with the same
            ' "#1" substitution is tried. The handle from either attempt is used.
            If lHwndEcritureParent.ToInt32 = 0 Then
                lHwndEcritureParent = dialogBox.findHwndWindow(My.Component.Resources.AuResources.GetStringValue("var_dlgSentItems_Name1").Replace("#1", CType(My.Component.ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderSentMail).Name, String)), "#32770")
            End If

            ' Or evaluates both sides, and either missing window fails the test. For example, if
            ' the first dialog is found but neither title form of the second matches, the score is
            ' 0. The ReadyState is still Ok, because the phase ran correctly even though the user
            ' did not pass.
            If lHwndGCVParent.ToInt32 = 0 Or lHwndEcritureParent.ToInt32 = 0 Then
                result.Score = 0        ' test not successful : no rating will be recorded
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when both dialog handles are non-zero.
            result.Score = 100      ' test successful: record a rating of 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            ' rethrow for debugging purpose
            Throw
        Catch ex As Exception
            ' The leaf-level catch handler handles real errors
            Dim newEx As Exceptions.WindowsApplicationException
            newEx = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6214_Test_Error
            Trace.TraceError("Error : " + newEx.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            ' rethrow for debugging purpose
            Throw newEx
        Finally
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

        ' Unlike the other phases, Test returns a new Ok state and never calls MyBase.Test. The
        ' outcome is carried by result.Score and result.Message.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Surcharge TestComplete 
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' This is where PreInit's saved state is undone. The order of the restore steps
            ' matters, because they differ on the success and failure paths.
            Dim myReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Faire cette liste, en se mettant du côté de la reproductibilité de l'environnement et non le la nécessité de la donnée
                If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return myReadyState
            End If

            ' On success, user parameters are restored first, then registry values, and only after
            ' that does FinalTasks receive Paths. Both restores read from the same userParameters
            ' instance that PreInit filled.
            My.Component.TestComplete.RestoreParamUser(userParameters)
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            My.Component.TestComplete.FinalTasks(Paths)
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            ' rethrow for debugging purpose
            Throw
        Catch ex As Exception
            ' The leaf-level catch handler handles real errors
            Dim newEx As Exceptions.WindowsApplicationException
            newEx = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU7x6214_TestComplete_Error
            Trace.TraceError("Error : " + newEx.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            ' rethrow for debugging purpose
            Throw newEx
        Finally
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' After the restores and FinalTasks succeed, the base class supplies the final ReadyState
        ' for this last phase.
        Return MyBase.TestComplete()
    End Function

End Class
