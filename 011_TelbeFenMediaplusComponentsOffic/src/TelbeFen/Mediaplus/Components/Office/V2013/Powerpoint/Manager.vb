' Adapts the base component manager to a hosted Office application. Showing and hiding go to the
' current assigned unit, while focus, disposal and the wait dialog go to
' My.Component.ApplicationManager. BeforeQuit runs cleanup for specific units and refuses the quit
' while the application reports itself busy. Long base operations are wrapped in a wait dialog:
' each one records currentMode, starts the dialog, calls the base and then closes the dialog.
' Message boxes close the dialog when shown and reopen it for currentMode when closed. The
' UseWaitDialog switch comes from GetConfiguration, and it stays False, the structure default,
' until that method runs.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

Namespace Global.TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint
    Public Class Manager
        Inherits TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component.Manager

#Region "Declarations"

        ''' <summary>
        ''' Options du composant
        ''' </summary>
        Friend Structure ComponentOptions
            ''' <summary>
            ''' Set to True when the "UseWait" custom option is missing or cannot be parsed as a
            ''' Boolean.
            ''' </summary>
            Public UseWaitDialog As Boolean
        End Structure

        ''' <summary>
        ''' Filled by GetConfiguration and read by every wait-dialog override before it starts a
        ''' dialog.
        ''' </summary>
        Private pioOptions As ComponentOptions
        
#End Region

#Region "Properties"
        
        ''' <summary>
        ''' Reads and writes the inherited pioPaths field, typed as Component.Paths; Paths(...) and
        ''' Paths.TemplateFolder(...) in BeforeQuit go through it.
        ''' </summary>
        Protected Overloads Property Paths() As Component.Paths
            Get
                Return pioPaths
            End Get
            Set(ByVal value As Component.Paths)
                pioPaths = value
            End Set
        End Property
#End Region

#Region "Overrides"

        Protected Overrides Sub SetPaths()

            ' Assigned before MyBase.SetPaths runs, so the base call already sees this instance in
            ' pioPaths.
            Me.Paths = New Component.Paths

            MyBase.SetPaths()


        End Sub

        ''' <summary>
        ''' Disposing
        ''' </summary>
        ''' <param name="disposing"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            MyBase.Dispose(disposing)

            ' Runs after the base disposal and whatever the value of disposing is, so the
            ' application manager is released on both dispose paths.
            My.Component.ApplicationManager.Dispose()
        End Sub

        ''' <summary>
        ''' Cachage de l'application
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub HideApplication()
            Me.CurrentAU.HideApplication()
        End Sub

        Protected Overrides Sub ShowApplication()
            Me.CurrentAU.ShowApplication()

            ' For this one unit, the host window is brought to the foreground after showing. A
            ' GhostWindow is shown on a separate thread while setForeGroundHwnd targets the main
            ' window of the process whose id is in ResourceManager.processId. Join makes
            ' ShowApplication wait for that thread to finish. Exceptions from this step are caught
            ' and do not leave the method.
            If CurrentAU.Id = "4x6101" Then
                Try
                    Dim myDialogBox As New AssignedUnits.Tools.DialogBox
                    Dim hwndPowerpnt As IntPtr
                    Dim thread As New Threading.Thread(Sub()
                                                           Dim ghost As New GhostWindow
                                                           ghost.Show()
                                                       End Sub)
                    thread.Start()
                    hwndPowerpnt = Process.GetProcessById(AssignedUnits.Tools.ResourceManager.processId).MainWindowHandle
                    myDialogBox.setForeGroundHwnd(hwndPowerpnt)
                    thread.Join()
                Catch ex As Exception

                End Try

            End If

        End Sub

        ''' <summary>
        ''' Passage de l'application au premier plan
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub SetFocusApplication()
            ' Focus goes through the application manager rather than through CurrentAU, unlike
            ' show and hide.
            My.Component.ApplicationManager.Activate(False)
        End Sub


        ''' <summary>
        ''' Traitement effectué avant de quitter l'UA et prendre la décision de quitter ou non
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function BeforeQuit(ByRef msgboxContent As TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent) As Boolean
            ' Returning True lets the unit quit; returning False refuses, and msgboxContent then
            ' holds the warning to display. The unit-specific cleanup below runs before the busy
            ' check, so it happens even when the quit is refused.
            Tracehelp.DebutTrace(Me.GetType.ToString, "BeforeQuit")

            'Pour l'UA 'fermer le Package'
            If CurrentAU.Id = "2x6603" Then
                Dim myDialogBox As New AssignedUnits.Tools.DialogBox
                myDialogBox.ClosePackageCDROMBdd(CurrentAU.Resources)
                myDialogBox = Nothing
            End If
            'Pour l'UA 'Imprimer scénario' : fermer les fichiers Word ouverts par JALRALOR Eediteur
            If CurrentAU.Id = "2x6604" Then
                Dim myDialogBox As New AssignedUnits.Tools.DialogBox
                myDialogBox.CloseWordBdd(CurrentAU.Resources)
                myDialogBox = Nothing
            End If

            ' While the application reports IsBusy, quitting is refused and the temporary-file
            ' cleanup further down is skipped.
            If My.Component.ApplicationManager.IsApplicationAlive = My.Component.ApplicationManager.EnuApplicationSate.IsBusy Then
                msgboxContent = New MessageBoxContent
                With msgboxContent
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Exclamation
                    .Message = Resources.GetStringValue("General_Message_AL")
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                End With

                Tracehelp.FinTrace(Me.GetType.ToString, "BeforeQuit", False.ToString)
                Return False
            End If

            'suppression des fichiers temporaires inclus dans la dll JALRALOR 
            My.Component.ApplicationManager.deleteJALRALORTempFile(Paths(CurrentAU.Resources))
            My.Component.ApplicationManager.deleteJALRALORTempFile(Paths.TemplateFolder(CurrentAU.Resources))

            Tracehelp.FinTrace(Me.GetType.ToString, "BeforeQuit", True.ToString)
            Return True
        End Function

        ''' <summary>
        ''' Réactiver le layout de l'application
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub ResumeApplicationLayout()
            ' Only tracing happens here; the Try/Finally keeps the begin and end trace lines
            ' paired, which keeps the trace indentation balanced.
            Tracehelp.DebutTrace(Me.GetType.ToString, "ResumeApplicationLayout")
            Try
            Finally
                Tracehelp.FinTrace(Me.GetType.ToString, "ResumeApplicationLayout")
            End Try

        End Sub

        ''' <summary>
        ''' Couper le rafraichissement de l'UI
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub SuspendApplicationLayout()
            ' Only tracing, like ResumeApplicationLayout; nothing suspends the UI here.
            Tracehelp.DebutTrace(Me.GetType.ToString, "SuspendApplicationLayout")
            Try
            Finally
                Tracehelp.FinTrace(Me.GetType.ToString, "SuspendApplicationLayout")
            End Try

        End Sub

#Region "Gestion de la WaitDialog"

        Protected Overrides Sub GetConfiguration()

            MyBase.GetConfiguration()

            ' récupération des options personnalisées dans le fichier de configuration
            pioOptions = New ComponentOptions
            ' TryParse leaves the out value False on failure, so True must be set explicitly. For
            ' example, "false" gives False, while "yes" or a missing value gives True.
            If (Boolean.TryParse(Config.GetCustomOptionValue("UseWait"), pioOptions.UseWaitDialog) = False) Then
                pioOptions.UseWaitDialog = True
            End If
        End Sub

        Protected Overrides Sub MessageBoxOnShown(ByVal sender As Object, ByVal e As System.EventArgs)
            ' The state None asks the manager to close whichever dialog is open, not a specific
            ' one.
            MyBase.MessageBoxOnShown(sender, e)
            ' si le composant affiche une messagebox : fermeture d'une éventuelle waitdialog
            My.Component.ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.None)
        End Sub

        ''' <summary>
        ''' The dialog is reopened with the same arguments its original start used: 2000 as the
        ''' first delay for GoToNextAU and StartAgainExercice, and 0 for the two test modes. If
        ''' currentMode matches none of the cases, no dialog is shown.
        ''' </summary>
        Protected Overrides Sub MessageBoxOnClosed(ByVal sender As Object, ByVal e As System.EventArgs)
            MyBase.MessageBoxOnClosed(sender, e)
            ' si on utilise la waitdialog
            If pioOptions.UseWaitDialog Then
                ' on affiche une nouvelle waitdialog
                Select Case Me.currentMode
                    Case WaitDialogManager.WaitDialogShowState.GoToNextAU
                        My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.GoToNextAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)
                    Case WaitDialogManager.WaitDialogShowState.TestCurrentAU
                        My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.TestCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)
                    Case WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU
                        My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)
                    Case WaitDialogManager.WaitDialogShowState.StartAgainExercice
                        My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.StartAgainExercice, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Mode d'affichage courant de la fenêtre d'attente
        ''' </summary>
        ''' <remarks></remarks>
        Private currentMode As WaitDialogManager.WaitDialogShowState

        ''' <summary>
        ''' The dialog opens only when the option is on, but CloseWaitDialog is called either way
        ''' after the base navigation finishes.
        ''' </summary>
        Protected Overrides Sub ManageGoToNextAU()
            If pioOptions.UseWaitDialog Then
                ' The mode is stored before starting so that a message box closed during the base
                ' call reopens this same dialog.
                Me.currentMode = WaitDialogManager.WaitDialogShowState.GoToNextAU
                My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.GoToNextAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)
            End If
            MyBase.ManageGoToNextAU()
            My.Component.ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.GoToNextAU)
        End Sub

        Protected Overrides Function ManageTestCurrentAU() As Boolean
            If pioOptions.UseWaitDialog Then
                Me.currentMode = WaitDialogManager.WaitDialogShowState.TestCurrentAU
                My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.TestCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)
            End If
            ' The result is kept so that the dialog is closed before it is returned.
            Dim tmpRes As Boolean = MyBase.ManageTestCurrentAU()
            My.Component.ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.TestCurrentAU)
            Return tmpRes
        End Function

        Protected Overrides Function ManageTestCompleteCurrentAU() As Boolean
            If pioOptions.UseWaitDialog Then
                Me.currentMode = WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU
                My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)
            End If
            ' Same start, call and close sequence as ManageTestCurrentAU, using the
            ' TestCompleteCurrentAU state.
            Dim tmpRes As Boolean = MyBase.ManageTestCompleteCurrentAU()
            My.Component.ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU)
            Return tmpRes
        End Function

        Protected Overrides Sub FormsManagerOnStartAgain()
            If pioOptions.UseWaitDialog Then
                ' Restarting the exercise uses the same 2000/1000 arguments as moving to the next
                ' unit.
                Me.currentMode = WaitDialogManager.WaitDialogShowState.StartAgainExercice
                My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.StartAgainExercice, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)
            End If
            MyBase.FormsManagerOnStartAgain()
            My.Component.ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.StartAgainExercice)
        End Sub

        Protected Overrides Sub FormsManagerOnQuit()
            ' Quitting has no wait dialog of its own; after the base quit, any open dialog is
            ' closed with None.
            MyBase.FormsManagerOnQuit()
            My.Component.ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.None)
        End Sub

#End Region

        ''' <summary>
        ''' Raised by the base class; the serialized exception is not read here, and the only effect
        ''' is closing any open wait dialog.
        ''' </summary>
        Private Sub ThrowException(ByVal SerializedException As String) Handles MyBase.ExceptionThrown
            My.Component.ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.None)
        End Sub

#End Region

    End Class
End Namespace
