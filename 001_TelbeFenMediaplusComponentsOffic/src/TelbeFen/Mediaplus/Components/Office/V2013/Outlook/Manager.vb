' Outlook-specific component manager built on the plugin base Manager. It installs its own Paths,
' hands showing and hiding to the current assigned unit, refuses to quit while Outlook is busy,
' and empties the working folder when quitting. It wraps the next-step, test, test-complete and
' restart flows in a wait dialog controlled by the UseWait option. currentMode records the last of
' these flows, so that when a message box closes, MessageBoxOnClosed reopens the matching wait
' dialog.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits
Imports TelbeFen.Common.Exceptions

Imports Microsoft.Office.Interop
Imports Microsoft.Win32
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports System.Runtime.InteropServices

Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.My.Component

Namespace Global.TelbeFen.Mediaplus.Components.Office.V2013.Outlook
Public Class Manager
    Inherits Client.Plugin.Base.V1.Component.Manager

#Region " Types "
    ''' <summary>
    ''' This holds a single flag. Until GetConfiguration runs, UseWaitDialog keeps its default of
    ''' False.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure ComponentOptions
        Public UseWaitDialog As Boolean
    End Structure
#End Region

#Region " Fields "

    ' Options du composant
    Private pioOptions As ComponentOptions
    ''' <summary>
    ''' This starts as None and is set only by the four wrapped flows when the wait dialog is
    ''' enabled. Nothing here resets it, so it keeps the last flow's value after that flow ends.
    ''' </summary>
    Private currentMode As WaitDialogManager.WaitDialogShowState = WaitDialogManager.WaitDialogShowState.None
#End Region

#Region " Properties "
    ''' <summary>
    ''' Overloads hides the base property with the Outlook Component.Paths type while storing the
    ''' value in MyBase.Paths.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return MyBase.Paths
        End Get
        Set(ByVal Value As Component.Paths)
            MyBase.Paths = Value
        End Set
    End Property
#End Region

#Region " Methods "
    Protected Overrides Sub SetPaths()

        ' The Outlook Paths object is assigned before MyBase.SetPaths runs.
        Paths = New Component.Paths
        MyBase.SetPaths()

    End Sub

    Protected Overrides Sub SetFocusApplication()

        ApplicationManager.Activate(True)

    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The base is disposed first, then the shared ApplicationManager.
        MyBase.Dispose(disposing)
        ApplicationManager.Dispose()
    End Sub

    Protected Overrides Sub HideApplication()
        Me.CurrentAU.HideApplication()

    End Sub

    Protected Overrides Sub ShowApplication()
        Me.CurrentAU.ShowApplication()

    End Sub

    ' Suppression des exercices
    Protected Overrides Function BeforeQuit(ByRef msgboxContent As Client.Plugin.Base.V1.Forms.MessageBoxContent) As Boolean

        ' Création de l'objecteFolderManager qui contiendra toutes les méthodes
        ' permettant le traitement dans le dossier Outlook
        Dim jalralorManager As New AssignedUnits.Tools.JalralorFolderManager

        Dim common As New AssignedUnits.Tools.Common

        If ApplicationManager.IsApplicationAlive = ApplicationManager.EnuApplicationSate.IsBusy Then
            msgboxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent

            With msgboxContent
                .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                .Icon = Windows.Forms.MessageBoxIcon.Warning
                .Message = AssignedUnits.My.Component.Resources.AuResources.GetStringValue("General_Message_AL")
                .Title = AssignedUnits.My.Component.Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
            End With

            Return False
        Else

            ' Vidage du dossier des fichiers provisoires
            common.emptyTheFolder(Me.Paths.Workingfolder)

            Return True

        End If
    End Function

    Protected Overrides Sub ResumeApplicationLayout()

        Try

        Catch ex As Exception

        End Try

    End Sub

    Protected Overrides Sub SuspendApplicationLayout()

        Try

        Catch ex As Exception

        End Try

    End Sub

    Protected Overrides Sub GetConfiguration()
        MyBase.GetConfiguration()
        ' The options are rebuilt after the base configuration is read, so a new call discards the
        ' previous flag.
        pioOptions = New ComponentOptions
        ' On vérifie si l'option d'affichage de la fenêtre d'attente est passé
        If Not Boolean.TryParse(Config.GetCustomOptionValue("UseWait"), pioOptions.UseWaitDialog) Then
            ' Par défaut, on affiche la boite d'attente
            pioOptions.UseWaitDialog = True
        End If

    End Sub

    ''' <summary>
    ''' The AfterQuitExercice wait dialog is closed as soon as a message box is shown, whatever flow
    ''' is running.
    ''' </summary>
    Protected Overrides Sub MessageBoxOnShown(sender As Object, e As System.EventArgs)
        MyBase.MessageBoxOnShown(sender, e)

        ' On ferme la fenêtre d'attente
        ' pour afficher confortablement la messageBox
        ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.AfterQuitExercice)
    End Sub

    ''' <summary>
    ''' When UseWaitDialog is on, this reopens the wait dialog for the flow recorded in currentMode,
    ''' with the same arguments that flow used when it started. With None, nothing is reopened.
    ''' </summary>
    Protected Overrides Sub MessageBoxOnClosed(sender As Object, e As System.EventArgs)
        MyBase.MessageBoxOnClosed(sender, e)

        If pioOptions.UseWaitDialog Then

            ' Si on traitait précédement le GotoNextAU, 
            ' on repasse en mode d'attente     
            Select Case currentMode
                Case WaitDialogManager.WaitDialogShowState.GoToNextAU
                    ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.GoToNextAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)

                    ' Si on traitait précdement le TestCurrentAU
                    ' on repasse en mode d'attente    
                Case WaitDialogManager.WaitDialogShowState.TestCurrentAU
                    ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.TestCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)

                    ' Si on traitait précdement le TestCompleteCurrentAU
                    ' on repasse en mode d'attente
                Case WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU
                    ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)

                    ' Si on traitait la redémarrage de l'exercice
                    ' on repasse en mode d'attente    
                Case WaitDialogManager.WaitDialogShowState.StartAgainExercice
                    ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.StartAgainExercice, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)
            End Select

        End If

    End Sub

    ''' <summary>
    ''' The wait dialog is started before the base step and closed after it. The close is called
    ''' even when UseWaitDialog is False.
    ''' </summary>
    Protected Overrides Sub ManageGoToNextAU()


        If pioOptions.UseWaitDialog Then
            currentMode = WaitDialogManager.WaitDialogShowState.GoToNextAU
            ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.GoToNextAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)

        End If

        MyBase.ManageGoToNextAU()


        ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.GoToNextAU)


    End Sub

    Protected Overrides Function ManageTestCurrentAU() As Boolean

        If pioOptions.UseWaitDialog Then
            currentMode = WaitDialogManager.WaitDialogShowState.TestCurrentAU
            ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.TestCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)
        End If

        ' The base result is kept so it can be returned after the wait dialog is closed.
        Dim returnValue As Boolean = MyBase.ManageTestCurrentAU()


        ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.TestCurrentAU)

        Return returnValue


    End Function

    Protected Overrides Function ManageTestCompleteCurrentAU() As Boolean
        If pioOptions.UseWaitDialog Then
            currentMode = WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU
            ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)

        End If

        ' The same start, run and close pattern as ManageTestCurrentAU, under the
        ' TestCompleteCurrentAU state.
        Dim returnValue As Boolean = MyBase.ManageTestCompleteCurrentAU()


        ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU)

        Return returnValue


    End Function

    ''' <summary>
    ''' The restart flow follows the same pattern, using the StartAgainExercice state and the same
    ''' arguments as GoToNextAU.
    ''' </summary>
    Protected Overrides Sub FormsManagerOnStartAgain()

        If pioOptions.UseWaitDialog Then
            currentMode = WaitDialogManager.WaitDialogShowState.StartAgainExercice
            ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.StartAgainExercice, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)
        End If


        MyBase.FormsManagerOnStartAgain()


        ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.StartAgainExercice)


    End Sub

    Protected Overrides Sub FormsManagerOnQuit()

        ' The base quit runs first; only then is any remaining AfterQuitExercice wait dialog
        ' closed.
        MyBase.FormsManagerOnQuit()

        'On referme la dernière fenêtre s'il y en a une devant
        ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.AfterQuitExercice)

    End Sub

    ''' <summary>
    ''' Handles the base ExceptionThrown event by closing the AfterQuitExercice wait dialog.
    ''' </summary>
    Private Sub ThrowException(ByVal SerializedException As String) Handles MyBase.ExceptionThrown

        ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.AfterQuitExercice)

    End Sub
#End Region

End Class
End Namespace
