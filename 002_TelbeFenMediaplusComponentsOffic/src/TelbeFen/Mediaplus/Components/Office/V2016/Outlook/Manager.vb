' Adapts the base component manager to an Outlook-driven exercise. Each navigation or test
' operation can show a wait dialog around the base call. The dialog is enabled by the UseWait
' option, which GetConfiguration reads and which defaults to true. Each operation records its mode
' in currentMode before showing the dialog. When a message box opens, MessageBoxOnShown closes the
' dialog, and MessageBoxOnClosed restarts it for that recorded mode. BeforeQuit refuses to quit
' while the application reports itself busy; otherwise it empties the working folder from
' Component.Paths.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.ExceptionHandling
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

Namespace Global.TelbeFen.Mediaplus.Components.Office.V2016.Outlook
    Public Class Manager
        Inherits Client.Plugin.Base.V1.Component.Manager

#Region "Private members"

        ''' <summary>
        ''' Stays at the structure default (UseWaitDialog False) until GetConfiguration runs, so
        ''' wait dialogs are off before configuration is read.
        ''' </summary>
        Private pioOptions As ComponentOptions
        ''' <summary>
        ''' Set only when UseWaitDialog is true, and never reset after a dialog closes, so it keeps
        ''' the last operation's mode. The starting value None matches no case in
        ''' MessageBoxOnClosed, so nothing is restarted before the first operation.
        ''' </summary>
        Private currentMode As WaitDialogManager.WaitDialogShowState = WaitDialogManager.WaitDialogShowState.None

        Friend Structure ComponentOptions
            Public UseWaitDialog As Boolean
        End Structure

#End Region

#Region "Constructor"

        Public Sub New()
            MyBase.New()
        End Sub

#End Region

#Region "Protected members for paths management"

        ''' <summary>
        ''' Paths properties. This component has specific path.
        ''' </summary>
        ''' <value></value> 
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Shadows Property Paths() As Component.Paths
            Get
                ' Shadows re-exposes the base Paths typed as this component's Paths so
                ' Workingfolder is reachable here. This relies on SetPaths having stored a
                ' Component.Paths instance.
                Return MyBase.Paths
            End Get
            Set(ByVal Value As Component.Paths)
                MyBase.Paths = Value
            End Set
        End Property

        ''' <summary>
        ''' Set paths
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub SetPaths()
            ' Assigned before the base call, so Paths already holds the component-specific
            ' instance when MyBase.SetPaths runs.
            Paths = New Component.Paths()
            MyBase.SetPaths()
        End Sub

#End Region

#Region "Protexted members to manage component"

        Protected Overrides Sub SetFocusApplication()
            AssignedUnits.My.Component.ApplicationManager.Activate(True)
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The base manager is disposed first, then the shared application manager.
            MyBase.Dispose(disposing)
            AssignedUnits.My.Component.ApplicationManager.Dispose()
        End Sub

        Protected Overrides Sub HideApplication()
            CurrentAU.HideApplication()
        End Sub

        Protected Overrides Sub ShowApplication()
            CurrentAU.ShowApplication()
        End Sub

        Protected Overrides Function BeforeQuit(ByRef msgboxContent As MessageBoxContent) As Boolean
            Dim folderManager As New JalralorFolderManager()
            Dim commonTools As New AssignedUnits.Tools.Common()
            ' The application state is queried once; that single answer decides whether quitting
            ' is allowed.
            Dim tmpApplicationState As AssignedUnits.My.Component.ApplicationManager.EnuApplicationSate = AssignedUnits.My.Component.ApplicationManager.IsApplicationAlive()

            ' Only the busy state blocks quitting. Every other state, including a dead
            ' application, goes on to clean up and returns True.
            If tmpApplicationState = AssignedUnits.My.Component.ApplicationManager.EnuApplicationSate.IsBusy Then
                ' Inform the user about outlook state
                msgboxContent = New MessageBoxContent
                With msgboxContent
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                    .Message = AssignedUnits.My.Component.Resources.AuResources.GetStringValue("General_Message_AL")
                    .Title = AssignedUnits.My.Component.Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                End With
                ' Indique que le traitement doit etre annulé
                BeforeQuit = False
                ' Returns False with msgboxContent filled in, so the caller can show the warning
                ' instead of quitting.
                Exit Function
            Else
                ' Clean the JALRALOR working directory
                commonTools.emptyTheFolder(Paths.Workingfolder)
                ' Quitting is allowed only after the working folder has been emptied.
                Return True
            End If

        End Function

        ''' <summary>
        ''' Layout suspend and resume are deliberately no-ops for this component.
        ''' </summary>
        Protected Overrides Sub ResumeApplicationLayout()
        End Sub

        Protected Overrides Sub SuspendApplicationLayout()
        End Sub

        Protected Overrides Sub GetConfiguration()
            MyBase.GetConfiguration()

            ' A fresh structure on each call, so a re-read configuration does not keep a stale
            ' value.
            pioOptions = New ComponentOptions()

            ' Tente de trouver une option dans le fichier de config
            ' Si aucune option trouvée, dans ce cas Boolean.TryParse renvoie false, et si une valeur est trouvée mais qu'elle ne peut pas etre convertie (quand le parsing échoue) également
            If Not Boolean.TryParse(Config.GetCustomOptionValue("UseWait"), pioOptions.UseWaitDialog) Then
                ' A missing or unparseable value enables the dialog. For example, "false" gives
                ' False, while "no" fails TryParse and gives True.
                pioOptions.UseWaitDialog = True
            End If

        End Sub

        Protected Overrides Sub MessageBoxOnShown(ByVal sender As Object, ByVal e As System.EventArgs)
            MyBase.MessageBoxOnShown(sender, e)

            ' The wait dialog is closed as soon as a message box appears, passing the
            ' AfterQuitExercice state.
            AssignedUnits.My.Component.ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.AfterQuitExercice)
        End Sub

        Protected Overrides Sub MessageBoxOnClosed(ByVal sender As Object, ByVal e As System.EventArgs)
            MyBase.MessageBoxOnClosed(sender, e)
            ' Affiche l'attent de l'utilisateur en fonction du mode
            If pioOptions.UseWaitDialog Then
                ' Restarts the dialog that was showing before the message box, using the same
                ' arguments as the operation that set currentMode. Navigation modes pass 2000 as
                ' the first number and test modes pass 0.
                Select Case currentMode
                    Case WaitDialogManager.WaitDialogShowState.GoToNextAU
                        AssignedUnits.My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.GoToNextAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)
                    Case WaitDialogManager.WaitDialogShowState.StartAgainExercice
                        AssignedUnits.My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.StartAgainExercice, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)
                    Case WaitDialogManager.WaitDialogShowState.TestCurrentAU
                        AssignedUnits.My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.TestCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)
                    Case WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU
                        AssignedUnits.My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)
                End Select
            End If
        End Sub

        Protected Overrides Sub ManageGoToNextAU()

            ' Affichage du mode d'attente
            If pioOptions.UseWaitDialog Then
                ' The mode is recorded before the dialog starts, so a message box raised during
                ' the base call can restore the matching dialog when it closes.
                currentMode = WaitDialogManager.WaitDialogShowState.GoToNextAU
                AssignedUnits.My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.GoToNextAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)
            End If

            MyBase.ManageGoToNextAU()

            ' The close call runs even when UseWaitDialog is false, so the dialog is closed no
            ' matter whether one was started here.
            AssignedUnits.My.Component.ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.GoToNextAU)
        End Sub

        Protected Overrides Function ManageTestCurrentAU() As Boolean

            ' Affichage du mode d'attente
            If pioOptions.UseWaitDialog Then
                currentMode = WaitDialogManager.WaitDialogShowState.TestCurrentAU
                AssignedUnits.My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.TestCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)
            End If


            ' The result is held so the dialog can be closed before returning it.
            Dim result As Boolean = MyBase.ManageTestCurrentAU()
            AssignedUnits.My.Component.ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.TestCurrentAU)

            Return result
        End Function

        Protected Overrides Function ManageTestCompleteCurrentAU() As Boolean

            ' Affichage du mode d'attente
            If pioOptions.UseWaitDialog Then
                currentMode = WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU
                AssignedUnits.My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)
            End If


            ' Same pattern as ManageTestCurrentAU: hold the result, close the dialog, then return.
            Dim result As Boolean = MyBase.ManageTestCompleteCurrentAU()
            AssignedUnits.My.Component.ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU)

            Return result
        End Function

        Protected Overrides Sub FormsManagerOnStartAgain()

            ' Affichage du mode d'attente
            If pioOptions.UseWaitDialog Then
                currentMode = WaitDialogManager.WaitDialogShowState.StartAgainExercice
                AssignedUnits.My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.StartAgainExercice, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)
            End If


            ' The dialog stays up for the whole restart and is closed only after the base restart
            ' returns.
            MyBase.FormsManagerOnStartAgain()
            AssignedUnits.My.Component.ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.StartAgainExercice)
        End Sub

        Protected Overrides Sub FormsManagerOnQuit()
            ' The base quit runs first; the dialog is closed afterwards with the AfterQuitExercice
            ' state.
            MyBase.FormsManagerOnQuit()
            AssignedUnits.My.Component.ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.AfterQuitExercice)
        End Sub

#End Region


#Region "callback function for manager"
        ''' <summary>
        ''' Runs on the base ExceptionThrown event and only closes the wait dialog; the serialized
        ''' exception text is not used here.
        ''' </summary>
        Private Sub ThrowException(ByVal SerializedException As String) Handles MyBase.ExceptionThrown

            AssignedUnits.My.Component.ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.AfterQuitExercice)

        End Sub

#End Region

    End Class
End Namespace
