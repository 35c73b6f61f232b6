' Adapts the base component manager to a PowerPoint-hosted application. Show, hide and focus
' requests go to the current assigned unit or the shared ApplicationManager, and two unit IDs get
' extra work when the application is shown or quit. Navigation and test steps are wrapped in a
' wait dialog, controlled by the "UseWait" custom option that GetConfiguration reads into
' pioOptions. Each wrapped step records itself in currentMode, starts the dialog, runs the base
' step and then closes the dialog for that same state. After a message box closes,
' MessageBoxOnClosed reopens the dialog for the recorded step; the message-box-shown, quit and
' exception paths close it using the AfterQuitExercice state.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Configuration
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools

Namespace Global.TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint
Public Class Manager
    Inherits Base.V1.Component.Manager

#Region " Member "

    ''' <summary>
    ''' Definit les options disponibles pour la gestion du wait dialog
    ''' </summary>
    ''' <remarks></remarks>
    Friend Structure ComponentOptions
        ''' <summary>
        ''' GetConfiguration sets this to True when the "UseWait" option cannot be parsed as a
        ''' Boolean; otherwise it holds the parsed value.
        ''' </summary>
        Dim UseWaitDialog As Boolean
    End Structure

    ''' <summary>
    ''' Holds the structure default (UseWaitDialog False) until GetConfiguration replaces it, so no
    ''' wait dialog is started before configuration has been read.
    ''' </summary>
    Private pioOptions As ComponentOptions
    ''' <summary>
    ''' Holds the last step for which a wait dialog was started. It is not reset when that step's
    ''' dialog closes, so any later message box reopens the dialog for the most recent step.
    ''' </summary>
    Private currentMode As Base.V1.Forms.WaitDialogManager.WaitDialogShowState = 0

#End Region

#Region " Properties "

    ''' <summary>
    ''' Backed by the inherited pioPaths field. BeforeQuit uses it to reach WorkingFolder and
    ''' TemplateFolder on the component's own Paths type.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property


#End Region

#Region " Methods "

    Protected Overrides Sub SetPaths()
        ' The field is set to a Component.Paths before the base runs, so the shadowed Paths
        ' property returns this type for WorkingFolder and TemplateFolder.
        Paths = New Component.Paths
        MyBase.SetPaths()
    End Sub

    ''' <summary>
    ''' Libère les ressources
    ''' </summary>
    ''' <param name="disposing"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The base resources are released first, and the shared ApplicationManager is disposed
        ' afterwards.
        MyBase.Dispose(disposing)
        My.Component.ApplicationManager.Dispose()
    End Sub

    ''' <summary>
    ''' Masque l'application
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub HideApplication()
        MyBase.CurrentAU.HideApplication()
    End Sub

    ''' <summary>
    ''' Réaffiche l'application
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub ShowApplication()
        MyBase.CurrentAU.ShowApplication()

        Dim myDialogBox As DialogBox = Nothing

        ' Only unit "4x6101" gets the extra foreground handling below; every other unit is only
        ' reshown.
        Select Case MyBase.CurrentAU.Id
            Case "4x6101"

                Try


                    myDialogBox = New DialogBox


                    ' The GhostWindow is created and shown on its own thread, while this thread
                    ' looks up the PowerPoint window handle and passes it to the dialog box.
                    Dim t As New Threading.Thread(Sub()
                                                      Dim ghostWin As New GhostWindow
                                                      ghostWin.Show()
                                                  End Sub)



                    t.Start()

                    ' The handle comes from the PowerPoint process ApplicationManager holds;
                    ' this whole step runs only for unit 4x6101.
                    Dim hw As IntPtr = System.Diagnostics.Process.GetProcessById(My.Component.ApplicationManager.getProcess.Id).MainWindowHandle

                    myDialogBox.setForeGroundHwnd(hw)

                    ' Blocks until the ghost window thread's delegate returns. Any exception
                    ' raised in this block, including a failed process lookup, is caught, so
                    ' ShowApplication still returns normally.
                    t.Join()

                Catch erro As Exception

                End Try




        End Select

    End Sub

    ''' <summary>
    ''' Active la fenêtre d'application
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub SetFocusApplication()
        ' Focus is given through the shared ApplicationManager, not the assigned unit.
        My.Component.ApplicationManager.Activate(False)
    End Sub

    ''' <summary>
    ''' Traite spécifiquement la fermeture du QCM
    ''' </summary>
    ''' <param name="msgboxContent"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function BeforeQuit(ByRef msgboxContent As Base.V1.Forms.MessageBoxContent) As Boolean
        Tracehelp.DebutTrace([GetType]().ToString(), "BeforeQuit")
        ' For these two units, a new DialogBox closes a resource of the current unit before the
        ' busy check, so this cleanup runs even when the quit is then refused.
        Select Case MyBase.CurrentAU.Id

            Case "2x6603"
                Dim dialogBox As New DialogBox

                dialogBox.ClosePackageCDROMBdd(MyBase.CurrentAU.Resources)

            Case "2x6604"
                Dim dialogBox As New DialogBox

                dialogBox.CloseWordBdd(MyBase.CurrentAU.Resources)

        End Select

        ' When the application reports IsBusy, the quit is refused. The caller gets the warning
        ' text through the ByRef msgboxContent, the method returns False, and the temp files are
        ' left in place.
        Dim isAppAlive As My.Component.ApplicationManager.EnuApplicationSate = My.Component.ApplicationManager.IsApplicationAlive()
        If isAppAlive = My.Component.ApplicationManager.EnuApplicationSate.IsBusy Then
#Region "--------------ERREUR MESSAGE----------"
            'impossible to launch the application while it's busy
            msgboxContent = New MessageBoxContent
            With msgboxContent
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Exclamation
                .Message = Resources.GetStringValue("General_Message_AL")
                .Title = Resources.GetStringValue("MessageBox_Title_Warning")
            End With
            Tracehelp.FinTrace([GetType]().ToString(), "BeforeQuit", False)
#End Region
            Return False
        End If

        ' Temp files are removed from both the working and the template folder of the current
        ' unit's resources, and only when the quit goes ahead.
        My.Component.ApplicationManager.deleteJALRALORTempFile(Paths.WorkingFolder(MyBase.CurrentAU.Resources))
        My.Component.ApplicationManager.deleteJALRALORTempFile(Paths.TemplateFolder(MyBase.CurrentAU.Resources))

        Tracehelp.FinTrace([GetType]().ToString(), "BeforeQuit", True)
        Return True
    End Function

    ''' <summary>
    ''' Retablit l'agencement de l'application (mise en veille)
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub ResumeApplicationLayout()
        Tracehelp.DebutTrace([GetType]().ToString(), "ResumeApplicationLayout")
        Try
        Finally
            Tracehelp.FinTrace([GetType]().ToString(), "ResumeApplicationLayout")
        End Try
    End Sub

    ''' <summary>
    ''' Suspend l'agencement de l'application (mise en veille)
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub SuspendApplicationLayout()
        Tracehelp.DebutTrace([GetType]().ToString(), "SuspendApplicationLayout")
        Try
        Finally
            Tracehelp.FinTrace([GetType]().ToString(), "SuspendApplicationLayout")
        End Try
    End Sub

#Region "WaitDialog management"

    ''' <summary>
    ''' Initilisationdes options de la classe
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub GetConfiguration()
        MyBase.GetConfiguration()

        pioOptions = New ComponentOptions
        ' Example: "false" parses to False and the dialog is disabled. An empty or unparsable
        ' value such as "yes" makes TryParse fail, so the flag is forced to True.
        If Not Boolean.TryParse(Config.GetCustomOptionValue("UseWait"), pioOptions.UseWaitDialog) Then
            pioOptions.UseWaitDialog = True
        End If
    End Sub

    ''' <summary>
    ''' Gère  l'affichage de la popup
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub MessageBoxOnShown(sender As Object, e As EventArgs)
        MyBase.MessageBoxOnShown(sender, e)
        ' Closes the dialog using the AfterQuitExercice state, whatever step currentMode holds.
        My.Component.ApplicationManager.CloseWaitDialog(Base.V1.Forms.WaitDialogManager.WaitDialogShowState.AfterQuitExercice)
    End Sub

    ''' <summary>
    ''' Gère la fermeture de la popup
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub MessageBoxOnClosed(sender As Object, e As EventArgs)
        MyBase.MessageBoxOnClosed(sender, e)

        ' With the option off, no dialog is reopened, even though currentMode may still hold an
        ' earlier step.
        If Not pioOptions.UseWaitDialog Then
            Return
        End If

        ' Each case repeats the StartWaitDialog call of the method that set that mode, with the
        ' same numeric arguments: 2000 for next-unit and start-again, 0 for the two test steps,
        ' and 1000 in every case.
        Select Case currentMode

            Case Base.V1.Forms.WaitDialogManager.WaitDialogShowState.GoToNextAU
                My.Component.ApplicationManager.StartWaitDialog(Base.V1.Forms.WaitDialogManager.WaitDialogShowState.GoToNextAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)

            Case Base.V1.Forms.WaitDialogManager.WaitDialogShowState.StartAgainExercice
                My.Component.ApplicationManager.StartWaitDialog(Base.V1.Forms.WaitDialogManager.WaitDialogShowState.StartAgainExercice, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)

            Case Base.V1.Forms.WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU
                My.Component.ApplicationManager.StartWaitDialog(Base.V1.Forms.WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)

            Case Base.V1.Forms.WaitDialogManager.WaitDialogShowState.TestCurrentAU
                My.Component.ApplicationManager.StartWaitDialog(Base.V1.Forms.WaitDialogManager.WaitDialogShowState.TestCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)

        End Select
    End Sub


    ''' <summary>
    ''' Gère l'affichage du waitDialog sur "changement d'AU"
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub ManageGoToNextAU()
        ' The dialog is closed after the base step even when the option is off, so CloseWaitDialog
        ' may be called without a matching start.
        If pioOptions.UseWaitDialog Then
            currentMode = Base.V1.Forms.WaitDialogManager.WaitDialogShowState.GoToNextAU
            My.Component.ApplicationManager.StartWaitDialog(Base.V1.Forms.WaitDialogManager.WaitDialogShowState.GoToNextAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)
        End If

        ' The base navigation runs between start and close, so the dialog covers the whole unit
        ' change.
        MyBase.ManageGoToNextAU()

        My.Component.ApplicationManager.CloseWaitDialog(Base.V1.Forms.WaitDialogManager.WaitDialogShowState.GoToNextAU)
    End Sub

    ''' <summary>
    ''' Gère l'affichage du waitDialog sur "changement d'AU"
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Function ManageTestCurrentAU() As Boolean
        If pioOptions.UseWaitDialog Then
            currentMode = Base.V1.Forms.WaitDialogManager.WaitDialogShowState.TestCurrentAU
            My.Component.ApplicationManager.StartWaitDialog(Base.V1.Forms.WaitDialogManager.WaitDialogShowState.TestCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)
        End If

        ' The base result is kept so the dialog can be closed before it is returned to the caller.
        Dim result As Boolean = MyBase.ManageTestCurrentAU()


        My.Component.ApplicationManager.CloseWaitDialog(Base.V1.Forms.WaitDialogManager.WaitDialogShowState.TestCurrentAU)

        Return result
    End Function

    ''' <summary>
    ''' Gère l'affichage du waitDialog sur "changement d'AU"
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Function ManageTestCompleteCurrentAU() As Boolean
        If pioOptions.UseWaitDialog Then
            currentMode = Base.V1.Forms.WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU
            My.Component.ApplicationManager.StartWaitDialog(Base.V1.Forms.WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)
        End If

        ' Follows the same start, run, close order as ManageTestCurrentAU, but for the
        ' complete-test state.
        Dim result As Boolean = MyBase.ManageTestCompleteCurrentAU()


        My.Component.ApplicationManager.CloseWaitDialog(Base.V1.Forms.WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU)

        Return result
    End Function

    ''' <summary>
    ''' Gère l'affichage du waitDialog sur "Recommencer"
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub FormsManagerOnStartAgain()
        ' Uses the same 2000 and 1000 arguments as the next-unit step and records
        ' StartAgainExercice for any message box shown during the restart.
        If pioOptions.UseWaitDialog Then
            currentMode = Base.V1.Forms.WaitDialogManager.WaitDialogShowState.StartAgainExercice
            My.Component.ApplicationManager.StartWaitDialog(Base.V1.Forms.WaitDialogManager.WaitDialogShowState.StartAgainExercice, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)
        End If

        MyBase.FormsManagerOnStartAgain()

        My.Component.ApplicationManager.CloseWaitDialog(Base.V1.Forms.WaitDialogManager.WaitDialogShowState.StartAgainExercice)
    End Sub

    ''' <summary>
    ''' Gère l'affichage du waitDialog sur "Quitter"
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub FormsManagerOnQuit()
        ' No dialog is started here. The base quit runs first, and then any open dialog is closed
        ' with the AfterQuitExercice state.
        MyBase.FormsManagerOnQuit()
        My.Component.ApplicationManager.CloseWaitDialog(Base.V1.Forms.WaitDialogManager.WaitDialogShowState.AfterQuitExercice)
    End Sub

    ''' <summary>
    ''' Gère l'exception
    ''' </summary>
    ''' <param name="SerializedException">Exception sérialisée</param>
    ''' <remarks></remarks>
    Private Sub ThrowException(SerializedException As String) Handles MyBase.ExceptionThrown
        ' Runs on the base ExceptionThrown event and only closes the wait dialog; the serialized
        ' exception text is not used here.
        My.Component.ApplicationManager.CloseWaitDialog(Base.V1.Forms.WaitDialogManager.WaitDialogShowState.AfterQuitExercice)
    End Sub



#End Region

#End Region


End Class
End Namespace
