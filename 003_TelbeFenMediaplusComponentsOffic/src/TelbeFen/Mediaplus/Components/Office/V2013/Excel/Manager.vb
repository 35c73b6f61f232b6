Option Strict On
Option Explicit On

Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits
Imports System.Diagnostics

Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

Imports Component = TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component
Imports ApplicationManager = TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.My.Component.ApplicationManager
Imports BaseManager = TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component.Manager

Imports AU = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports System.Threading




Namespace Global.TelbeFen.Mediaplus.Components.Office.V2013.Excel
Public Class Manager
    Inherits BaseManager

#Region "Composant configuration"
    ''' <summary>
    ''' Composant structure porteuse du composant
    ''' </summary>
    ''' <remarks>Structure porteuse du composant : variables d'options entre autres<br />
    ''' Peut avoir une utilité dans le cadre du débug
    ''' donc pas "d'empeschage" au scope
    ''' </remarks>
    Friend Structure ComponentOptions
        'Wait Dialog : 
        'Lorsque l'application Excel est en mode "Busy" (cad encore en état 
        'de traitement, on affiche cette fenetre
        Public UseWaitDialog As Boolean
    End Structure

    Private pioOptions As ComponentOptions
    Private _processid As Integer

#End Region
#Region "SPECIFIC"


    ''' <summary>
    ''' Paths du composant
    ''' </summary>
    ''' <remarks>Partie spécialisée de la classe : PathComponent</remarks>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' DirectCast throws unless pioPaths holds a Component.Paths, which SetPaths makes sure
            ' of.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Affectation des chemins du composant
    ''' </summary>
    ''' <remarks>Structure Paths spécialisée</remarks>
    Protected Overrides Sub SetPaths()
        ' The specialised Paths instance must exist before MyBase.SetPaths, so the base fills in
        ' this instance rather than a plain one.
        Paths = New Component.Paths()
        MyBase.SetPaths()
    End Sub

    ''' <summary>
    ''' Redéfinition - Selon type d'applicatif, cette méthode pourra être réabondée
    ''' </summary>
    ''' <remarks>
    ''' Redéfinit 
    ''' Focus spécialisé
    ''' </remarks>
    Protected Overrides Sub SetFocusApplication()
        ApplicationManager.Activate()
    End Sub
    'S'il y avait besoin de recharger des paramètres géré dans le fichier app.config
    ''' <summary>
    ''' Chargement des paramètres du .config
    ''' </summary>
    Protected Overrides Sub GetConfiguration()
        'Permet un chargement des infos propres à la console i.e. passées
        'dans le object de la configuration 
        'La première inforamtion à expoiter par une console est la scénarisation
        'à trouver (son type)
        MyBase.GetConfiguration()
        Me.pioOptions = New ComponentOptions()
        ' If the option is missing or not "True"/"False", TryParse fails and leaves False behind,
        ' so the default of showing the wait dialog has to be set again here.
        If Not Boolean.TryParse(Me.Config.GetCustomOptionValue("UseWait"), Me.pioOptions.UseWaitDialog) Then
            Me.pioOptions.UseWaitDialog = True
        End If

    End Sub
    ''' <summary>
    ''' Suppression d'un fichier
    ''' </summary>
    ''' <param name="pathFile">chemin du fichier à supprimer</param>
    Private Sub DeleteFile(ByVal pathFile As String)

        Try
            Dim saveAttributes As Integer
            ' Mask of FileAttributes ReadOnly (1) and Hidden (2): a file with either one is kept
            ' and only traced, e.g. attributes 33 (ReadOnly plus Archive) keep it.
            Dim attributesNotAllowed As Integer = 3 'on interdit aux fichier lecture seule(1)  et caché(2) d'etre supprimé

            If IO.File.Exists(pathFile) Then

                Try
                    saveAttributes = IO.File.GetAttributes(pathFile)

                    If (attributesNotAllowed And saveAttributes) > 0 Then

                        System.Diagnostics.Trace.TraceWarning("File not deleted : " & pathFile)
                        System.Diagnostics.Trace.TraceWarning("File Attributes : " & saveAttributes)

                    Else
                        IO.File.Delete(pathFile)
                    End If
                Catch e As IO.FileNotFoundException

                End Try

            End If
        Catch ex As Exception

            Dim wex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la suppression des fichiers d'un dossier", ex)
            wex.Data.Add("DeleteFile_ErrorOn", pathFile)

            Trace.TraceError("Error : " & wex.ToString)
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", GetType(FileSystem).ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString()))
            Throw wex

        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Ressources de libération du composant
    ''' </summary>
    ''' <remarks>En bonne pratique de cloture</remarks>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Dim pathFile As String
        Dim themeFileName As String

        themeFileName = String.Empty
        ' The theme name is read through ApplicationManager, so it has to be computed before
        ' ApplicationManager is disposed below.
        themeFileName = ResourceManager.GetOfficeThemeName(ApplicationManager.GetUILanguage) & ".thmx"

        MyBase.Dispose(disposing)
        ApplicationManager.Dispose()
        ' DeleteFile rethrows on failure, so an undeletable chart template stops Dispose before
        ' the theme file is attempted.
        pathFile = IO.Path.Combine(Me.Paths.AppDataTemplatePath, "Charts\JALRALOR.crtx")
        DeleteFile(pathFile)
        pathFile = IO.Path.Combine(Me.Paths.ThemePath, themeFileName)
        DeleteFile(pathFile)

    End Sub

    Protected Overrides Sub HideApplication()
        CurrentAU.HideApplication()
    End Sub


    Protected Overrides Sub ShowApplication()
        CurrentAU.ShowApplication()
        ' Only the exercise with this Id gets the ghost window and the foreground handle; any
        ' failure in this block is ignored, so showing the application still completes.
        If CurrentAU.Id = "4x6101" Then
            Try
                Dim box As New DialogBox
                Dim tactiveGhostWindowThread As Thread
                ' The ghost window is shown on a thread of its own; Join further down blocks until
                ' that thread's delegate returns.
                tactiveGhostWindowThread = New System.Threading.Thread(Sub()
                                                                           Dim ghostWindow As New GhostWindow
                                                                           ghostWindow.Show()
                                                                       End Sub)
                tactiveGhostWindowThread.Start()

                ' GetProcessById throws if no process has this id, which lands in the empty Catch
                ' and skips the foreground call.
                Dim pId As IntPtr = Process.GetProcessById(ResourceManager.processId).MainWindowHandle
                box.setForeGroundHwnd(pId)
                tactiveGhostWindowThread.Join()
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Possibilité de quitter l'application
    ''' </summary>
    ''' <returns>True : possibilité de quitter - False : Impossible de quitter</returns>
    ''' <remarks>
    ''' Spécifique au type
    ''' concernant le mode Busy ou pas 
    ''' </remarks>
    Protected Overrides Function BeforeQuit(ByRef msgboxContent As MessageBoxContent) As Boolean
        'Rappel : sauf si des conditions spécifiques à l'app (EXCEL), ne rien faire dans cette méthode 
        'qui sera réuitilisée tels quels pourd autres applis
        TraceHelp.DebutTrace("Manager", "BeforeQuit")
        ' Html exercises can always be quit and skip both the busy check and the edit-mode check;
        ' CurrentAU must be an AssignedUnitModel or this cast throws.
        If CType(Me.CurrentAU, AssignedUnitModel).Type = AssignedUnitModel.enuAuType.Html Then
            TraceHelp.FinTrace("Manager", "BeforeQuit")
            Return True
        End If
        ' The evaluation database is closed for this exercise even when the quit is then refused
        ' below.
        If CurrentAU.Id = "4x6508" Then
            Dim access As New AccessibleDialog(CurrentAU.Resources)
            access.CloseEvaluateBdd()
        End If

        ' msgboxContent is only filled when quitting is refused; a busy application and a
        ' non-executable ready state give the same warning.
        If ApplicationManager.IsApplicationAlive = ApplicationManager.ApplicationSate.IsBusy Then
            msgboxContent = New MessageBoxContent
            With msgboxContent
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Warning
                .Message = Resources.GetStringValue("General_Message_AL")
                .Title = ""
            End With
            TraceHelp.FinTrace("Manager", "BeforeQuit")
            Return False
        Else
            ' Any ready state other than Executable refuses the quit.
            If AssignedUnits.My.Component.PreTest.IsInEditMode(Me.Resources).ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                msgboxContent = New MessageBoxContent
                With msgboxContent
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                    .Message = Resources.GetStringValue("General_Message_AL")
                    .Title = ""
                End With
                TraceHelp.FinTrace("Manager", "BeforeQuit")
                Return False
            End If
        End If
        TraceHelp.FinTrace("Manager", "BeforeQuit")
        Return True
    End Function


    ''' <summary>
    ''' Errors from the Excel object are ignored, so resuming screen updates never throws.
    ''' </summary>
    Protected Overrides Sub ResumeApplicationLayout()
        Try
            If ApplicationManager.Application IsNot Nothing Then
                ApplicationManager.Application.ScreenUpdating = True
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Errors from the Excel object are ignored, so suspending screen updates never throws.
    ''' </summary>
    Protected Overrides Sub SuspendApplicationLayout()
        Try
            If ApplicationManager.Application IsNot Nothing Then
                ApplicationManager.Application.ScreenUpdating = False
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Identifiant de processus
    ''' </summary>
    Friend Property processid As Integer
        Get
            Return Me._processid
        End Get
        Set(value As Integer)
            Me._processid = value
        End Set
    End Property

#Region "Wait Dialog"
    ''' <summary>
    ''' Evenement intervenant lors de l'affichage de la MsgBox de lancement du Test
    ''' </summary>
    ''' <param name="sender">Sender</param>
    ''' <param name="e">ARguments de l'évènement</param>
    Protected Overrides Sub MessageBoxOnShown(ByVal sender As Object, ByVal e As System.EventArgs)
        MyBase.MessageBoxOnShown(sender, e)
        ' Whatever wait dialog is open is closed when the message box appears, so the box is not
        ' hidden behind it.
        ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.AfterQuitExercice)
    End Sub
    ''' <summary>
    ''' Evènement intervenant lors de la fermeture de la  MsgBox de lancement du Test
    ''' </summary>
    ''' <param name="sender">Sender</param>
    ''' <param name="e">Arguments de l'évènement</param>
    Protected Overrides Sub MessageBoxOnClosed(ByVal sender As Object, ByVal e As System.EventArgs)
        MyBase.MessageBoxOnClosed(sender, e)
        ' currentMode is only set by the Manage methods and never cleared, so the dialog of the
        ' last recorded mode is reopened; None or Quit reopen nothing.
        If Me.pioOptions.UseWaitDialog Then
            Select Case Me.currentMode
                Case WaitDialogManager.WaitDialogShowState.GoToNextAU
                    ' These arguments must match those passed by the matching Manage method, so
                    ' the reopened dialog behaves like the first one.
                    ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.GoToNextAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)
                Case WaitDialogManager.WaitDialogShowState.TestCurrentAU
                    ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.TestCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)
                Case WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU
                    ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)
                Case WaitDialogManager.WaitDialogShowState.StartAgainExercice
                    ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.StartAgainExercice, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)
            End Select


        End If
    End Sub

    ''' <summary>
    ''' Variable d'état indiquant le mode courant d'affichage de la Fenetre d'attente.
    ''' </summary>
    Dim currentMode As WaitDialogManager.WaitDialogShowState = WaitDialogManager.WaitDialogShowState.None

    ''' <summary>
    ''' Manager - Prise en compte de l'affichage de la fenetre d'attente au démarrage de l'exo suivant
    ''' </summary>
    Protected Overrides Sub ManageGoToNextAU()
        If Me.pioOptions.UseWaitDialog Then
            ' The mode is recorded before the dialog starts so that MessageBoxOnClosed can reopen
            ' the same dialog if a message box comes up during the step.
            Me.currentMode = WaitDialogManager.WaitDialogShowState.GoToNextAU
            ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.GoToNextAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)
        End If
        MyBase.ManageGoToNextAU()
        ' Closing happens even when UseWaitDialog is False.
        ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.GoToNextAU)
    End Sub
    ''' <summary>
    ''' Manager - Prise en compte de l'affichage de la fenetre d'attente au démarrage de l'exo courant
    ''' </summary>
    Protected Overrides Function ManageTestCurrentAU() As Boolean
        If Me.pioOptions.UseWaitDialog Then
            ' RestartAU is recorded even though this runs the test of the current exercise;
            ' MessageBoxOnClosed relies on this value.
            Me.currentMode = WaitDialogManager.WaitDialogShowState.TestCurrentAU
            ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.TestCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)
        End If
        Dim retour As Boolean = MyBase.ManageTestCurrentAU
        ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.TestCurrentAU)
        Return retour
    End Function
    ''' <summary>
    ''' Manager - Prise en compte de l'affichage de la fenetre d'attente au démarrage de l'exo en evaluation
    ''' </summary>
    Protected Overrides Function ManageTestCompleteCurrentAU() As Boolean
        If Me.pioOptions.UseWaitDialog Then
            Me.currentMode = WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU
            ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)
        End If
        Dim retour As Boolean = MyBase.ManageTestCompleteCurrentAU
        ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU)
        Return retour
    End Function
    ''' <summary>
    ''' Manager - Evènement rejoué.
    ''' </summary>
    Protected Overrides Sub FormsManagerOnStartAgain()
        If Me.pioOptions.UseWaitDialog Then
            ' Recorded before the base call so a message box raised during the restart can bring
            ' back this dialog.
            Me.currentMode = WaitDialogManager.WaitDialogShowState.StartAgainExercice
            ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.StartAgainExercice, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)
        End If
        MyBase.FormsManagerOnStartAgain()
        ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.StartAgainExercice)
    End Sub
    ''' <summary>
    ''' Manager - Evènement jouant lorsque l'utilisateur quitte
    ''' </summary>
    Protected Overrides Sub FormsManagerOnQuit()
        MyBase.FormsManagerOnQuit()
        ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.AfterQuitExercice)
    End Sub

    ''' <summary>
    ''' Any exception reported by the base closes the wait dialog so it does not stay open on top of
    ''' the error.
    ''' </summary>
    Private Sub ThrowException(SerializedException As String) Handles MyBase.ExceptionThrown
        ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.AfterQuitExercice)
    End Sub
#End Region


End Class
End Namespace
