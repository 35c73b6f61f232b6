' Shared helper routines that run while an exercise step against Outlook is checked or wound down.
' They restore registry and MRU values, restore the default folder, report whether Outlook is
' ready, close Outlook dialogs and windows, clear the working folder, and detect a Word or Excel
' window that is still open. Each method opens a trace with DebutTrace and closes it with FinTrace
' before rethrowing a failure. A WindowsApplicationException passes through unchanged; any other
' exception is wrapped with an error number from enuExceptionNumber. The functions return a
' ReadyState: Ok to go on, ShowDialogAndWaitForManualAction with a warning MessageBoxContent, or
' None.
Imports TelbeFen.Mediaplus
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions

Imports Microsoft.Win32
Imports System.Windows.Forms

Namespace My.Component
Friend NotInheritable Class TestComplete

    ''' <summary>
    ''' Error numbers set as ErrorNumber on the wrapping exception. Each of the five values belongs
    ''' to the method named in its prefix.
    ''' </summary>
    Friend Enum enuExceptionNumber
        TestComplete_RestoreParamUser_Error = 42506793
        TestComplete_CommonTasks_Error = 42506794
        TestComplete_CloseFile_Error = 42506795
        TestComplete_FinalTasks_Error = 42506796
        TestComplete_RestoreRegistryValues_Error = 42506865
    End Enum

    ''' <summary>
    ''' One instance is shared by RestoreRegistryValues, RestoreParamUser and FinalTasks for the
    ''' life of the class.
    ''' </summary>
    Private Shared common As New Tools.Common

    ''' <summary>
    ''' Used by FinalTasks to close the jalralor windows and delete the exercise items.
    ''' </summary>
    Private Shared jalralorManager As New Tools.JalralorFolderManager


    ''' <summary>
    ''' Read only by CloseFile; FinalTasks declares a local variable of the same name, which hides
    ''' this field inside that method.
    ''' </summary>
    Private Shared dialogBox As New Tools.DialogBox

    ''' <summary>
    ''' The private constructor leaves only the shared members usable.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    '''méthode utilisée pour la restauration des registres et des mru
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub RestoreRegistryValues(userParameters As Tools.UserParameters)
        ' If userParameters is Nothing, nothing is read or written in the registry, and the trace
        ' is still closed normally.
        Dim key As RegistryKey = Nothing
        ' This path is relative to HKEY_CURRENT_USER and is opened writable at the quickSearch
        ' step.
        Dim keypath As String = "Software\Microsoft\Office\15.0\Outlook\Options\General"

        TraceHelp.DebutTrace("TestComplete", "RestoreRegistryValues")

        Try

            If userParameters IsNot Nothing Then

                ' PONT_STRING is removed only when quickSearch is True. A missing key or a missing
                ' value is skipped without error.
                If userParameters.quickSearch = True Then
                    key = Registry.CurrentUser.OpenSubKey(keypath, True)

                    ' suprression de la clés OUTLOOK "PONT_STRING"
                    If key IsNot Nothing Then
                        ' This check comes first because RegistryKey.DeleteValue(name) throws when
                        ' the value does not exist.
                        If key.GetValue("PONT_STRING") IsNot Nothing Then
                            key.DeleteValue("PONT_STRING")
                        End If
                        ' The key is closed here, before the same variable is reused for the MRU
                        ' key, so the Options\General handle is not left open.
                        key.Close()
                    End If
                End If

                ' restauration des MRU
                key = common.getMruRegKey()
                ' MRU restoration runs whatever the value of quickSearch, using the key that
                ' common supplies.
                common.restoreMruValues(key, userParameters)
            End If
        Catch ex As WindowsApplicationException
            ' An exception that is already wrapped keeps its original error number; only the trace
            ' is closed before it is rethrown.
            TraceHelp.FinTrace("TestComplete", "RestoreRegistryValues")
            Throw
        Catch ex As Exception
            ' Any other failure, including one from the registry calls, is logged and rethrown as
            ' TestComplete_RestoreRegistryValues_Error.
            Dim tempEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode TestComplete.RestoreRegistryValues pour la restauration des valeurs dans le registre", ex)
            Trace.TraceError("Error : " & tempEx.ToString())
            TraceHelp.FinTrace("TestComplete", "RestoreRegistryValues")
            tempEx.ErrorNumber = enuExceptionNumber.TestComplete_RestoreRegistryValues_Error
            Throw tempEx
        End Try

        TraceHelp.FinTrace("TestComplete", "RestoreRegistryValues")
    End Sub

    ''' <summary>
    ''' méthode utilisée pour la restauration des paramètres user
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Sub RestoreParamUser(userParameters As Tools.UserParameters)

        Dim key As RegistryKey = Nothing

        TraceHelp.DebutTrace("TestComplete", "RestoreParamUser")

        Try

            If userParameters IsNot Nothing Then

                ' The default folder and view are restored only when at least one explorer was
                ' recorded; with countExplorers = 0 this method does nothing.
                If userParameters.countExplorers > 0 Then

                    ' restauration du dossier par défaut et de l'affichage
                    common.restoreDefaultFolder(userParameters)
                End If


            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("TestComplete", "RestoreParamUser")
            Throw
        Catch ex As Exception
            ' Failures inside restoreDefaultFolder that are not already wrapped come out with the
            ' RestoreParamUser error number.
            Dim tempEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode TestComplete.RestoreParamUser pour la vérification sur la restauration des paramètres utilisateurs", ex)
            Trace.TraceError("Error : " & tempEx.ToString())
            TraceHelp.FinTrace("TestComplete", "RestoreParamUser")
            tempEx.ErrorNumber = enuExceptionNumber.TestComplete_RestoreParamUser_Error
            Throw tempEx
        End Try

        TraceHelp.FinTrace("TestComplete", "RestoreParamUser")
    End Sub

    ''' <summary>
    ''' Maps the state returned by ApplicationManager.IsApplicationAlive to a ReadyState. Ok falls
    ''' through to the Ok result. IsBusy asks the caller to show a warning and wait. NotConnected
    ''' closes the application and returns None. Any other state returns None without closing
    ''' anything.
    ''' </summary>
    Friend Shared Function CommonTasks() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim content As V1.Forms.MessageBoxContent = Nothing

        TraceHelp.DebutTrace("TestComplete", "CommonTasks")

        Try

            Dim enuApplicationState As ApplicationManager.EnuApplicationSate = ApplicationManager.IsApplicationAlive

            Select Case enuApplicationState
                ' This case is deliberately empty, so control leaves the Select and reaches the Ok
                ' return below it.
                Case ApplicationManager.EnuApplicationSate.Ok

                Case ApplicationManager.EnuApplicationSate.IsBusy

                    ' The message and title come from the shared AuResources, which must have been
                    ' set before this runs, or the access fails and is wrapped as a CommonTasks
                    ' error.
                    content = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                    With content
                        .Message = Resources.AuResources.GetStringValue("General_Message_AL")
                        .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, content)

                Case ApplicationManager.EnuApplicationSate.NotConnected

                    ' The application is closed before the None state is returned, which is the
                    ' only difference from the Case Else branch.
                    ApplicationManager.CloseApplication()
                    Trace.TraceInformation("Retour : None")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None)

                Case Else
                    Trace.TraceInformation("Retour : None")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None)

            End Select

            Trace.TraceInformation("Retour : OK")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("TestComplete", "CommonTasks")
            Throw
        Catch ex As Exception
            ' A failure in IsApplicationAlive or CloseApplication that is not already wrapped gets
            ' TestComplete_CommonTasks_Error.
            Dim tempEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode TestComplete.CommonTasks pour chaque AU", ex)
            Trace.TraceError("Error : " & tempEx.ToString())
            TraceHelp.FinTrace("TestComplete", "CommonTasks")
            tempEx.ErrorNumber = enuExceptionNumber.TestComplete_CommonTasks_Error
            Throw tempEx
        End Try

    End Function

    ''' <summary>
    ''' Cleanup runs in a fixed order: the folder-examination dialog on Outlook's main window, then
    ''' the jalralor child windows, then the cached exercise items, and finally the contents of
    ''' paths.Workingfolder. If a step throws, the later steps are skipped.
    ''' </summary>
    Friend Shared Sub FinalTasks(paths As TelbeFen.Mediaplus.Components.Office.V2013.Outlook.Component.Paths)

        ' This local instance is the one used below; the shared dialogBox field is not touched
        ' here.
        Dim dialogBox As New Tools.DialogBox

        TraceHelp.DebutTrace("TestComplete", "FinalTasks")

        Try

            ' Fermeture de la boite de dialogue "outlook doit effectuer un examen de vos dossiers"
            dialogBox.closeExcludeDialogBox(ApplicationManager.getProcess.MainWindowHandle)

            ' Fermeture de toutes les fenêtres jalralor filles du process Outlook
            jalralorManager.closeAllJalralorWindows()

            ' Suppression des items mis en cache par l'exercice 
            jalralorManager.deleteJalralorExerciceItems()

            ' Vide le dossier Workingfolder
            common.emptyTheFolder(paths.Workingfolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("TestComplete", "FinalTasks")
            Throw
        Catch ex As Exception
            Dim tempEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction TestComplete.FinalTasks pour la finalisation du TestComplete de la question", ex)
            Trace.TraceError("Error : " & tempEx.ToString())
            TraceHelp.FinTrace("TestComplete", "FinalTasks")
            tempEx.ErrorNumber = enuExceptionNumber.TestComplete_FinalTasks_Error
            Throw tempEx
        End Try

        TraceHelp.FinTrace("TestComplete", "FinalTasks")
    End Sub

    ''' <summary>
    ''' Looks for a window titled sNameWindow. If none is found, it tries again with the name cut at
    ''' the first dot. If the window found has "Microsoft Word" or "Microsoft Excel" in its text, it
    ''' returns ShowDialogAndWaitForManualAction with the General_Message_AO warning; otherwise it
    ''' returns Ok.
    ''' </summary>
    Friend Shared Function CloseFile(sNameWindow As String) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ptrReturnWindow As IntPtr

        ' The message box content is created up front but filled only on the two paths that return
        ' the dialog state.
        Dim content As New V1.Forms.MessageBoxContent
        ' This ends as the index of the first dot, or the full length when there is no dot, and
        ' serves as the Substring length for the retry.
        Dim intExtension As Integer = 1

        TraceHelp.DebutTrace("TestComplete", "CloseFile")

        Try

            ''' <remarks>recuperer l'extension afin de ne conserver que la racine du doc</remarks>
            If sNameWindow.IndexOf(".") <> -1 Then
                ' The cut is at the first dot. "rapport.docx" gives 7, so the retry searches
                ' "rapport"; "a.b.xlsx" gives 1, so it searches "a".
                intExtension = sNameWindow.IndexOf(".")
            Else
                ' With no dot, the retry searches the same full name again.
                intExtension = sNameWindow.Length
            End If

            ''' <remarks>verifier si la pj est bien un document msword ou msexcel</remarks>
            ptrReturnWindow = dialogBox.getHwndWindow(sNameWindow, False, 0, False)
            ' A zero handle means no window matched the full name, so control goes to the retry in
            ' the Else branch.
            If Not (ptrReturnWindow.ToInt32() = 0) Then
                ' A window found under the full name whose text names neither application returns
                ' Ok at once, without trying the truncated name.
                If (dialogBox.GetText(ptrReturnWindow).Contains("Microsoft Word")) Or (dialogBox.GetText(ptrReturnWindow).Contains("Microsoft Excel")) Then
                    With content
                        .Message = Resources.AuResources.GetStringValue("General_Message_AO")
                        .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                    Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, content)
                End If
            Else

                ' A Nothing sNameWindow fails earlier, at IndexOf, and is reported as
                ' TestComplete_CloseFile_Error.
                ptrReturnWindow = dialogBox.getHwndWindow(sNameWindow.Substring(0, intExtension), False, 0, False)
                If Not (ptrReturnWindow.ToInt32() = 0) Then
                    If (dialogBox.GetText(ptrReturnWindow).Contains("Microsoft Word")) Or (dialogBox.GetText(ptrReturnWindow).Contains("Microsoft Excel")) Then

                        ''' <remarks>Correction du libellé du message selon la demande utilisateur + correction de l'icône (de OK à WARNING)</remarks>
                        With content
                            .Message = Resources.AuResources.GetStringValue("General_Message_AO")
                            .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Warning
                        End With
                        Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, content)
                    End If

                End If
            End If

            ' Reached when neither search finds a Word or Excel window.
            Trace.TraceInformation("Retour : OK")
            Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("TestComplete", "CloseFile")
            Throw
        Catch ex As Exception
            Dim tempEx As New WindowsApplicationException("Une erreur est survenue durant durant l'appel de la fonction TestComplete.CloseFile pour la fermeture de la pièce jointe du point 108", ex)
            ' Unlike the other methods, the error number is set here before the exception is
            ' logged.
            tempEx.ErrorNumber = enuExceptionNumber.TestComplete_CloseFile_Error
            Trace.TraceError("Error : " & tempEx.ToString())
            TraceHelp.FinTrace("TestComplete", "CloseFile")
            Throw tempEx
        End Try

    End Function

End Class
End Namespace
