' Runs the checking and cleanup phases of a PowerPoint exercise unit that scores whether two
' dialog windows are open. PreTest first calls IsPowerPointOpened, which confirms that the
' application object exists, its process is still running and its main window is visible. If any
' of those fails, it returns a ShowDialogAndStartAgain state that carries a warning message;
' otherwise the component's pre-test final tasks run. Test scores 0 or 100 from two ordered window
' checks. TestComplete closes PowerPoint dialogs, runs shared cleanup, restores the userParameters
' saved during PreInit and Init, closes files and quits PowerPoint for a hidden presentation. Each
' phase rethrows WindowsApplicationException unchanged and wraps any other exception with a number
' from enuExceptionNumber.
Imports Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit

Partial Class AU2x8603
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' Only the first member has an explicit value, and each later member is one more than the one
    ''' before it, so init_error is 74532096 and ispowerpointopened_error is 74532101; inserting a
    ''' member in the middle shifts every number after it.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x8603_preinit_error = 74532095
        AU2x8603_init_error
        AU2x8603_initcomplete_error
        AU2x8603_pretest_error
        AU2x8603_test_error
        AU2x8603_testcomplete_error
        AU2x8603_ispowerpointopened_error
    End Enum

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Returns the first non-Ok state, from either the PowerPoint check or the component final
    ''' tasks, and defers to the base PreTest only when both are Ok.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Vérifier que PowerPoint est toujours ouvert et visible
            Dim myReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = IsPowerPointOpened()
            ' A non-Ok state here carries the warning message box built in IsPowerPointOpened, so
            ' the caller can show it before starting again.
            If Not (myReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            ' Tâches de fin de pré-test de la classe
            myReadyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If Not (myReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException is passed on untouched, so the
            ' ispowerpointopened_error number raised by IsPowerPointOpened is not replaced with
            ' pretest_error.
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex2 As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' tagged pretest_error, which is logged through Trace.TraceError before being thrown.
            Dim currentEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex2)
            currentEx.ErrorNumber = enuExceptionNumber.AU2x8603_pretest_error
            Trace.TraceError("Error : " & currentEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw currentEx
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' The grade goes into the ByRef result, while the returned ReadyState only says the test ran;
    ''' a score of 0 still comes back with an Ok state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim dialog As New Components.Office.V2016.Powerpoint.AssignedUnits.Tools.DialogBox

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The result is replaced before the Try block, so the caller never sees an earlier Result
        ' object, even when a check throws.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try

            ' Check de la fenetre CD-ROM
            If Not dialog.IsWindowOpened("NUIDialog", Resources.GetStringValue("Var_Caption_CDROM")) Then
                ' The first window, a NUIDialog whose caption is Var_Caption_CDROM, is checked
                ' before anything else; if it is missing, the score is 0 with the
                ' Html_Response_SRF message and the second window is never looked at.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Check de la fenetre d'options CD-ROM
            If Not dialog.IsWindowOpened("NUIDialog", Resources.GetStringValue("Var_Caption_Options_CDROM")) Then
                ' This check is reached only when the first window is open; if the
                ' Var_Caption_Options_CDROM window is missing, the answer is judged with the
                ' Html_Response_B message instead.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks need both NUIDialog windows open at the same time.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            ' The catch blocks rethrow instead of returning, so no ReadyState comes back when a
            ' window check fails with an exception.
            Throw
        Catch ex2 As System.Exception
            Dim currentEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex2)
            currentEx.ErrorNumber = enuExceptionNumber.AU2x8603_test_error
            Trace.TraceError("Error : " & currentEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw currentEx
        Finally
            ' Runs on every exit, including the two early returns, so the DialogBox reference is
            ' dropped in each case.
            dialog = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' The steps must run in this order: dialogs are closed before the shared tasks, presentation
    ''' settings are restored before the working file closes, and the application settings are
    ''' restored before the folder-wide file closing and quitting.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim dialog As New Components.Office.V2016.Powerpoint.AssignedUnits.Tools.DialogBox
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim myReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            'Fermer toutes les fenêtres de dialogue de PowerPoint
            My.Component.ApplicationManager.getProcess.Refresh()
            ' The Refresh call just before discards cached process information, so
            ' MainWindowHandle is read from the current process state rather than a stale
            ' snapshot.
            dialog.CloseAllPowerPointWindows(My.Component.ApplicationManager.getProcess.MainWindowHandle)

            ' Tâches communes à l'ensemble des unités de formation
            myReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' When the common tasks return a state other than Ok, the presentation settings
            ' are not restored and the working file is not closed. On the message state, files
            ' in the working and template folders are closed. The application settings are
            ' restored before returning, also when that file closing fails.
            If Not (myReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                If myReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Fermer tous les fichiers ouvert dans les dossiers utilisé par JALRALOR
                    Dim stateCloseAllFiles As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    ' If the folder-wide close fails, its own state is returned in place of the
                    ' common-tasks state, after the application settings are restored.
                    If Not (stateCloseAllFiles.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return stateCloseAllFiles
                    End If
                End If
                ' Restauration des paramètres utilisateurs
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

            ' Restauration des paramètres utilisateurs pour la présentation
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            'Fermer la présentation de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermer la ou les fichiers laissés ouvert par le logiciel
            myReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            ' A non-Ok state from closing the other files returns here, before the application
            ' settings are restored and before the folder cleanup, quit and final tasks run.
            If Not (myReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

            ' Restauration des paramètres utilisateurs
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' Fermer tous les fichiers ouvert dans les dossiers JALRALOR
            myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)

            ' Reached only after the application settings are restored, so an early return from
            ' here leaves the settings already restored.
            If Not (myReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

            'Fermer PowerPoint si le fichier de travail est Caché
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' Tâches de fin de testcomplete de la classe
            myReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)

            ' The base TestComplete runs only when the final tasks report Ok.
            If Not (myReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex2 As Exception
            Dim currentEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex2)
            currentEx.ErrorNumber = enuExceptionNumber.AU2x8603_testcomplete_error
            Trace.TraceError("Error : " & currentEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw currentEx
        Finally
            ' The presentation opened during Init is released on every exit from this phase,
            ' whatever the outcome.
            presentation = Nothing
            dialog = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "IsPowerPointOpened"

    ''' <summary>
    ''' Makes three checks in order: the application object is not Nothing, its process has not
    ''' exited, and its main window is visible. The first failure returns ShowDialogAndStartAgain
    ''' with the same message box. This catch wraps every exception, including
    ''' WindowsApplicationException, with ispowerpointopened_error.
    ''' </summary>
    Private Function IsPowerPointOpened() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim dialog As New Components.Office.V2016.Powerpoint.AssignedUnits.Tools.DialogBox
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "IsPowerPointOpened")

        Try

            ' Informations Popup sur que PowerPoint n'est plus lance car il a été fermer par exemple
            Dim myMessageBox As New MessageBoxContent()
            ' The message box is built before any check, so all three failure returns share the
            ' same content; the Ok path leaves it unused.
            myMessageBox.Message = Resources.GetStringValue("General_Message_AM")
            myMessageBox.Title = Resources.GetStringValue("MessageBox_Title_Warning")
            myMessageBox.Buttons = System.Windows.Forms.MessageBoxButtons.OK
            myMessageBox.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation

            If My.Component.ApplicationManager.Application Is Nothing Then
                Trace.TraceInformation("Retour : is Nothing")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened", "ShowDialogAndStartAgain")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, myMessageBox)
            End If

            ' getProcess is reached only after the application object has been found, and
            ' HasExited is tested before MainWindowHandle is read from that process.
            If My.Component.ApplicationManager.getProcess.HasExited Then
                Trace.TraceInformation("Retour : HasExited")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened", "ShowDialogAndStartAgain")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, myMessageBox)
            End If

            ' A process that is still running but has its main window hidden also asks the user to
            ' start again.
            If Not dialog.IsVisibleWindow(My.Component.ApplicationManager.getProcess.MainWindowHandle) Then
                Trace.TraceInformation("Retour : NotVisible")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened", "ShowDialogAndStartAgain")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, myMessageBox)
            End If

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened", "Ok")
            Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As System.Exception
            Dim currentEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue lors de la fonction IsPowerPointOpened", ex)
            currentEx.ErrorNumber = enuExceptionNumber.AU2x8603_ispowerpointopened_error
            Trace.TraceError("Error : " & currentEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened")
            Throw currentEx
        Finally
            dialog = Nothing
        End Try

    End Function

#End Region

End Class
