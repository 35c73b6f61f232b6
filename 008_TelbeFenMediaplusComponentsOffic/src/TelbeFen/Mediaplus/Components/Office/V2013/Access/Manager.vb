' Adapts the base component manager to Access 2013. It installs its own Paths object and reads the
' UseWait option. Focus, disposal and Html container handling go to the shared ApplicationManager,
' while hiding and showing go to the current unit. Quitting is refused while Access is busy unless
' the unit is Html. Each navigation or test step records itself in currentMode, opens a wait
' dialog when the option is on, runs the base step, then closes that state's dialog. A message box
' closes the dialog while it is shown and reopens the dialog of currentMode once it is closed; any
' exception reported by the base also closes it.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools

Imports ApplicationManager = TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.My.Component.ApplicationManager
Imports BaseManager = TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component.Manager

Namespace Global.TelbeFen.Mediaplus.Components.Office.V2013.Access
    ''' <summary>
    ''' Component manager of Access 2013: wraps the base navigation and test steps in optional wait
    ''' dialogs and refuses to quit while Access is busy.
    ''' </summary>
    Public Class Manager
        Inherits BaseManager

#Region "Composant configuration"
        ''' <summary>
        ''' Structure porteuse du composant : variables d'options
        ''' </summary>
        Friend Structure ComponentOptions
            'Wait Dialog : lorsque l'application Access est en mode "Busy", on affiche cette fenetre
            Public UseWaitDialog As Boolean
        End Structure

        ''' <summary>
        ''' Filled by GetConfiguration. Until then UseWaitDialog keeps the structure default False,
        ''' so no wait dialog is opened.
        ''' </summary>
        Private pioOptions As ComponentOptions

        ''' <summary>
        ''' Set by each step that opens a wait dialog and not reset when the step ends, so
        ''' MessageBoxOnClosed reopens the dialog of the last such step. It stays None while wait
        ''' dialogs are off.
        ''' </summary>
        Private currentMode As WaitDialogManager.WaitDialogShowState = WaitDialogManager.WaitDialogShowState.None
#End Region

#Region "Paths"
        ''' <summary>
        ''' Paths du composant
        ''' </summary>
        Protected Shadows Property Paths() As Component.Paths
            Get
                ' The cast holds because SetPaths stores a Component.Paths in pioPaths; any other
                ' type there makes DirectCast throw an InvalidCastException.
                Return DirectCast(pioPaths, Component.Paths)
            End Get
            Set(ByVal Value As Component.Paths)
                pioPaths = Value
            End Set
        End Property

        ''' <summary>
        ''' Affectation des chemins du composant : the component's own Paths, filled by the base.
        ''' </summary>
        Protected Overrides Sub SetPaths()
            ' The component's instance is assigned before MyBase.SetPaths runs, so it already
            ' exists when the base step executes.
            Paths = New Component.Paths()
            MyBase.SetPaths()
        End Sub
#End Region

#Region "Composant"
        ''' <summary>
        ''' Chargement des paramètres de la configuration
        ''' </summary>
        Protected Overrides Sub GetConfiguration()
            MyBase.GetConfiguration()
            pioOptions = New ComponentOptions()
            ' Wait dialogs are on by default; only an explicit false value for "UseWait" turns them
            ' off.
            If Not Boolean.TryParse(Config.GetCustomOptionValue("UseWait"), pioOptions.UseWaitDialog) Then
                ' Worked case: "False" parses and disables the dialogs, while "no", an empty
                ' string or Nothing fail to parse and end up True here.
                pioOptions.UseWaitDialog = True
            End If
        End Sub

        Protected Overrides Sub SetFocusApplication()
            ApplicationManager.Activate()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The base is disposed first, then the Html container is closed, and only then is the
            ' shared application released.
            MyBase.Dispose(disposing)
            ApplicationManager.CloseHtmlContainer()
            ApplicationManager.Dispose()
        End Sub

        Protected Overrides Sub HideApplication()
            ' Delegated to the current unit; with no current unit, this call throws a
            ' NullReferenceException.
            CurrentAU.HideApplication()
        End Sub

        Protected Overrides Sub ShowApplication()
            CurrentAU.ShowApplication()
        End Sub

        ''' <summary>
        ''' Possibilité de quitter l'application
        ''' </summary>
        ''' <returns>True : possibilité de quitter - False : Impossible de quitter</returns>
        Protected Overrides Function BeforeQuit(ByRef msgboxContent As MessageBoxContent) As Boolean
            TraceHelp.DebutTrace("Manager", "BeforeQuit")
            ' Html exercises can always be quit.
            If CurrentAU IsNot Nothing AndAlso CType(CurrentAU, AssignedUnitModel).Type = AssignedUnitModel.enuAuType.Html Then
                TraceHelp.FinTrace("Manager", "BeforeQuit")
                Return True
            End If

            ' While the application is busy, quitting is refused and the message says why.
            If ApplicationManager.IsApplicationAlive() = ApplicationManager.EnuApplicationSate.IsBusy Then
                ' msgboxContent is passed ByRef, so this box goes back to the caller of BeforeQuit
                ' along with the False result.
                msgboxContent = New MessageBoxContent
                With msgboxContent
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                    .Message = Resources.GetStringValue("General_Message_AL")
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                End With
                TraceHelp.FinTrace("Manager", "BeforeQuit", "False")
                Return False
            End If
            TraceHelp.FinTrace("Manager", "BeforeQuit", "True")
            Return True
        End Function
#End Region

#Region "Wait Dialog"
        Protected Overrides Sub MessageBoxOnShown(ByVal sender As Object, ByVal e As System.EventArgs)
            MyBase.MessageBoxOnShown(sender, e)
            ' Whatever step is running, the wait dialog is asked to close under the
            ' AfterQuitExercice state while the message box is shown.
            ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.AfterQuitExercice)
        End Sub

        Protected Overrides Sub MessageBoxOnClosed(ByVal sender As Object, ByVal e As System.EventArgs)
            MyBase.MessageBoxOnClosed(sender, e)
            ' The dialog of the step in progress comes back, with the arguments of its Manage method.
            If pioOptions.UseWaitDialog Then
                ' Navigation states reopen with 2000 and 1000, and test states with 0 and 1000,
                ' the same numbers as their Manage methods; None and AfterQuitExercice reopen
                ' nothing.
                Select Case currentMode
                    Case WaitDialogManager.WaitDialogShowState.GoToNextAU, WaitDialogManager.WaitDialogShowState.StartAgainExercice
                        ApplicationManager.StartWaitDialog(currentMode, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)
                    Case WaitDialogManager.WaitDialogShowState.TestCurrentAU, WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU
                        ApplicationManager.StartWaitDialog(currentMode, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)
                End Select
            End If
        End Sub

        Protected Overrides Sub ManageGoToNextAU()
            If pioOptions.UseWaitDialog Then
                currentMode = WaitDialogManager.WaitDialogShowState.GoToNextAU
                ' The dialog is started before the base step runs, so it covers the whole step.
                ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.GoToNextAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)
            End If
            MyBase.ManageGoToNextAU()
            ' The close call is not guarded by UseWaitDialog, so it also runs when no dialog was
            ' started. It is skipped if the base step throws.
            ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.GoToNextAU)
        End Sub

        Protected Overrides Function ManageTestCurrentAU() As Boolean
            If pioOptions.UseWaitDialog Then
                currentMode = WaitDialogManager.WaitDialogShowState.TestCurrentAU
                ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.TestCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)
            End If
            ' The base result is held so the dialog can be closed before the result is returned.
            Dim result As Boolean = MyBase.ManageTestCurrentAU()
            ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.TestCurrentAU)
            Return result
        End Function

        Protected Overrides Function ManageTestCompleteCurrentAU() As Boolean
            If pioOptions.UseWaitDialog Then
                currentMode = WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU
                ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)
            End If
            ' Same pattern as ManageTestCurrentAU: the result is kept, the dialog of this state is
            ' closed, then the result is returned.
            Dim result As Boolean = MyBase.ManageTestCompleteCurrentAU()
            ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU)
            Return result
        End Function

        Protected Overrides Sub FormsManagerOnStartAgain()
            If pioOptions.UseWaitDialog Then
                currentMode = WaitDialogManager.WaitDialogShowState.StartAgainExercice
                ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.StartAgainExercice, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)
            End If
            ' The restart runs between opening and closing the StartAgainExercice dialog, as in
            ' ManageGoToNextAU.
            MyBase.FormsManagerOnStartAgain()
            ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.StartAgainExercice)
        End Sub

        Protected Overrides Sub FormsManagerOnQuit()
            MyBase.FormsManagerOnQuit()
            ' No dialog is opened for quitting. After the base quit has run, the dialog is closed
            ' under the AfterQuitExercice state.
            ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.AfterQuitExercice)
        End Sub

        ''' <summary>
        ''' Any exception reported by the base closes the wait dialog.
        ''' </summary>
        Private Sub ThrowException(ByVal SerializedException As String) Handles MyBase.ExceptionThrown
            ' The serialized exception text is not read; only the AfterQuitExercice close is
            ' issued.
            ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.AfterQuitExercice)
        End Sub
#End Region

    End Class
End Namespace
