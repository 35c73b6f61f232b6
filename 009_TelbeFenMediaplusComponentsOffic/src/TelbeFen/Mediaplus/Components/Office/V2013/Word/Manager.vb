' Adapts the base component manager to Word 2013 through the shared
' AssignedUnits.My.Component.ApplicationManager. GetConfiguration reads whether a wait dialog is
' wanted. The navigation, test and restart overrides each record a mode in currentMode, start the
' matching wait dialog, run the base step and then close the dialog. MessageBoxOnShown closes the
' dialog, and MessageBoxOnClosed restarts it from currentMode, so a message box shown during a
' step never sits under the dialog. BeforeQuit checks Word's state: a busy Word blocks the quit,
' and an idle one gets its remembered view type and zoom reapplied before the quit goes ahead.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms

Imports System.ComponentModel

Namespace Global.TelbeFen.Mediaplus.Components.Office.V2013.Word
    Public Class Manager
        Inherits TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component.Manager

        ' Options du composant
        Friend Structure ComponentOptions
            ''' <summary>
            ''' Comes from the custom option "UseWait". It is False until GetConfiguration runs,
            ''' because a new structure starts with False, and after that it is True unless the
            ''' option parses as False.
            ''' </summary>
            Public UseWaitDialog As Boolean
        End Structure

        ''' <summary>
        ''' Replaced as a whole in GetConfiguration. Every override that starts or restarts a wait
        ''' dialog reads it.
        ''' </summary>
        Private pioOptions As ComponentOptions

        ''' <summary>
        ''' Holds the last wait-dialog mode started by ManageGoToNextAU, ManageTestCurrentAU,
        ''' ManageTestCompleteCurrentAU or FormsManagerOnStartAgain. Only the constructor and those
        ''' four methods assign it, so it keeps that value after the step ends. MessageBoxOnClosed
        ''' restarts whichever mode it holds.
        ''' </summary>
        Private currentMode As WaitDialogManager.WaitDialogShowState

        Public Sub New()
            MyBase.New

            ' With None, MessageBoxOnClosed takes its Case Else until one of the four wrapped
            ' steps has run, so no dialog is restarted before then.
            currentMode = WaitDialogManager.WaitDialogShowState.None
        End Sub


#Region "Properties"
        ''' <summary>
        ''' Voir la description de la variable privée associée [pioPaths]
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Shadows Property Paths As Component.Paths
            Get
                ' Shadows the base property with the Word 2013 type, whose members resolve folders
                ' from the Office 15.0 registry keys and the component's resources. The backing
                ' field pioPaths is declared in a base class.
                Return Me.pioPaths
            End Get
            Set(ByVal Value As Component.Paths)
                Me.pioPaths = Value
            End Set
        End Property
#End Region

#Region "Methods"

        Protected Overrides Sub SetPaths()
            ' Assigns the Word-specific paths object first and only then delegates to the base
            ' implementation.
            Me.Paths = New Component.Paths

            MyBase.SetPaths()
        End Sub

        ''' <summary>
        ''' Procédure permettant de récupérer les valeurs des fichiers de configuration (App.Config)
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub GetConfiguration()
            MyBase.GetConfiguration()

            ' Initialisation
            pioOptions = New ComponentOptions

            ' When TryParse fails it sets UseWaitDialog to False, so the default has to be
            ' reassigned. Examples: "false" gives False, "True" gives True, and a missing, empty
            ' or unparsable value such as "yes" gives True.
            If Not Boolean.TryParse(Config.GetCustomOptionValue("UseWait"), pioOptions.UseWaitDialog) Then
                pioOptions.UseWaitDialog = True
            End If
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            MyBase.Dispose(disposing)

            ' Disposes the shared application manager after the base dispose has finished.
            AssignedUnits.My.Component.ApplicationManager.Dispose()
        End Sub

        '''<summary>
        ''' Masquer l'application externe
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub HideApplication()
            ' Hiding is delegated entirely to the current assigned unit.
            Me.CurrentAU.HideApplication()
        End Sub

        '''<summary>
        ''' Ré - afficher l'application externe et la remettre au premier plan
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub ShowApplication()


            ' This is an ordinary, case-sensitive string comparison. For this Id the unit's
            ' ShowApplication is not called. Instead a GhostWindow is shown on its own thread, and
            ' the main window of the process ResourceManager.processId is brought to the
            ' foreground through DialogBox. Any exception in this path is caught and ignored.
            If Me.CurrentAU.Id = "3x6101" Then
                Try

                    Dim objDialog As New DialogBox()

                    ' The thread only creates and shows the GhostWindow. It is started before the
                    ' foreground call and joined after it.
                    Dim threadShow As New System.Threading.Thread(Sub()
                                                                      Dim objGhost As New GhostWindow()
                                                                      objGhost.Show()
                                                                  End Sub)

                    threadShow.Start()


                    Dim localhandle As IntPtr

                    ' GetProcessById throws when no process has that id; the empty Catch below
                    ' absorbs it. MainWindowHandle is IntPtr.Zero when the process has no main
                    ' window.
                    localhandle = (Process.GetProcessById(ResourceManager.processId).MainWindowHandle)

                    objDialog.setForeGroundHwnd(localhandle)


                    ' Blocks until the GhostWindow thread's lambda has returned.
                    threadShow.Join()

                Catch ex As Exception

                End Try
            Else
                ' All other units show the application themselves.
                Me.CurrentAU.ShowApplication()
            End If

        End Sub

        ''' <summary>
        ''' Sauvegarde des objets spécifiques à l'application
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function BeforeQuit(ByRef msgboxContent As MessageBoxContent) As Boolean

            ' Returning True lets the quit go ahead. Returning False, with msgboxContent filled
            ' in, tells the caller to stop the quit and show that message. Each exit path ends the
            ' trace that is opened here.
            TraceHelp.DebutTrace([GetType]().ToString(), "BeforeQuit")

            ' CurrentAU must be an AssignedUnitModel at this point. The cast sits outside the Try,
            ' so a failed cast is not wrapped in WindowsApplicationException. HTML units need no
            ' Word processing and quit at once.
            If CType(Me.CurrentAU, AssignedUnitModel).Type = AssignedUnitModel.enuAuType.Html Then
                TraceHelp.FinTrace([GetType]().ToString(), "BeforeQuit")
                Return True
            End If

            'On teste s'il y a au moins une fenêtre visible pour Word car sinon pas de traitement à réaliser de la part du composant
            Try

                If (Me.CurrentAU.Id <> "3X6101") Then

                End If


                ' IsBusy blocks the quit, Ok restores the view, and every other state goes on to
                ' return True.
                Select Case (AssignedUnits.My.Component.ApplicationManager.IsApplicationAlive())


                    Case (AssignedUnits.My.Component.ApplicationManager.EnuApplicationSate.IsBusy)

                        'La valeur peut être == 1 OU > 1 car ici la problématique c'est de savoir s'il y a au moins une appli d'ouverte

                        'On affiche un message informant l'utilisateur qu'elle est bloquant (> 0 ou == 1)
                        'Cela signifie qu'il existe une ou plusieurs fenêtres en modal modeless
                        'Pas la peine de faire défiler toute la table des fenêtres
                        'Aucune Inter possible et blocage : il faut avoir fermé chacune d'elle pour que l'irida puisse tourner (peu importe qu'elle soient 'emprisonnées' dans Irida)
                        msgboxContent = New MessageBoxContent
                        ' The caller shows this box: an OK button, an exclamation icon, the
                        ' localized "General_Message_AL" text and the warning title.
                        With msgboxContent
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation

                            .Message = Resources.GetStringValue("General_Message_AL")

                            .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                        End With

                        TraceHelp.FinTrace([GetType]().ToString(), "BeforeQuit")

                        ' False stops the quit until Word is no longer busy.
                        Return False


                    Case (AssignedUnits.My.Component.ApplicationManager.EnuApplicationSate.Ok)


                        ' A value of -1 means nothing was recorded. The restore runs unless both
                        ' the view and the zoom are -1.
                        If Not (AssignedUnits.My.Component.ApplicationManager.currentView = -1) Or Not (AssignedUnits.My.Component.ApplicationManager.currentZoomPercent = -1) Then

                            ' There are three cases: an unsaved active document, a saved active
                            ' document, and no active document at all.
                            If (Not (AssignedUnits.My.Component.ApplicationManager.getActiveDocument() Is Nothing)) Then

                                ' An active document with an empty Path has never been saved. In
                                ' that case the view is applied to JALRALOR.docx, opened from
                                ' SourceFilePath, rather than to the active document, and that
                                ' file is then closed without saving.
                                If (AssignedUnits.My.Component.ApplicationManager.Application.ActiveDocument.Path = "") Then
                                    Dim tmp = AssignedUnits.My.Component.ApplicationManager.Application.ActiveDocument
                                    Dim documents = AssignedUnits.My.Component.ApplicationManager.Application.Documents
                                    Dim fname As Object = Path.Combine(Me.Paths.SourceFilePath, "JALRALOR.docx")
                                    ' Each Missing.Value fills an optional COM parameter, so Word
                                    ' uses its own default for it. The arguments are passed by
                                    ' position in the order Documents.Open declares them.
                                    Dim confirmConversion As Object = System.Reflection.Missing.Value
                                    Dim [readOnly] As Object = System.Reflection.Missing.Value
                                    Dim AddToRecentFiles As Object = System.Reflection.Missing.Value
                                    Dim PasswordDocument As Object = System.Reflection.Missing.Value
                                    Dim PasswordTemplate As Object = System.Reflection.Missing.Value
                                    Dim revert As Object = System.Reflection.Missing.Value
                                    Dim WritePasswordDocument As Object = System.Reflection.Missing.Value
                                    Dim WritePasswordTemplate As Object = System.Reflection.Missing.Value
                                    Dim Format As Object = System.Reflection.Missing.Value
                                    Dim Encoding As Object = System.Reflection.Missing.Value
                                    Dim Visible As Object = System.Reflection.Missing.Value
                                    Dim OpenAndRepair As Object = System.Reflection.Missing.Value
                                    Dim DocumentDirection As Object = System.Reflection.Missing.Value
                                    Dim NoEncodingDialog As Object = System.Reflection.Missing.Value
                                    Dim XMLTransform As Object = System.Reflection.Missing.Value

                                    Dim doc As Microsoft.Office.Interop.Word.Document = documents.Open(fname,
                                                                                                       confirmConversion,
                                                                                                       [readOnly],
                                                                                                       AddToRecentFiles,
                                                                                                       PasswordDocument,
                                                                                                       PasswordTemplate, revert,
                                                                                                       WritePasswordDocument,
                                                                                                       WritePasswordTemplate,
                                                                                                       Format, Encoding,
                                                                                                       Visible,
                                                                                                       OpenAndRepair,
                                                                                                       DocumentDirection,
                                                                                                       NoEncodingDialog,
                                                                                                       XMLTransform)


                                    ' The stored integer is cast to WdViewType. Zoom is set only
                                    ' when the resulting view is not the reading view.
                                    doc.ActiveWindow.View.Type = CType(AssignedUnits.My.Component.ApplicationManager.currentView, Microsoft.Office.Interop.Word.WdViewType)
                                    If Not doc.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdReadingView Then
                                        doc.ActiveWindow.View.Zoom.Percentage = AssignedUnits.My.Component.ApplicationManager.currentZoomPercent
                                    End If
                                    ' Closes without saving and releases the COM reference. The
                                    ' two GC rounds let pending finalizers run, so the runtime
                                    ' callable wrapper for the document is freed.
                                    doc.Close(SaveChanges:=False, OriginalFormat:=System.Reflection.Missing.Value, RouteDocument:=System.Reflection.Missing.Value)
                                    If Marshal.IsComObject(doc) Then Marshal.FinalReleaseComObject(doc)
                                    doc = Nothing
                                    GC.Collect()
                                    GC.WaitForPendingFinalizers()
                                    GC.Collect()
                                    GC.WaitForPendingFinalizers()
                                Else
                                    ' A saved active document gets the view and zoom directly; no
                                    ' extra file is opened.
                                    AssignedUnits.My.Component.ApplicationManager.Application.ActiveDocument.ActiveWindow.View.Type = CType(AssignedUnits.My.Component.ApplicationManager.currentView, Microsoft.Office.Interop.Word.WdViewType)
                                    If Not AssignedUnits.My.Component.ApplicationManager.Application.ActiveDocument.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdReadingView Then
                                        AssignedUnits.My.Component.ApplicationManager.Application.ActiveDocument.ActiveWindow.View.Zoom.Percentage = AssignedUnits.My.Component.ApplicationManager.currentZoomPercent
                                    End If
                                End If
                            Else
                                ' With no active document, the same open, apply and close sequence
                                ' on JALRALOR.docx is used.
                                Dim documents = AssignedUnits.My.Component.ApplicationManager.Application.Documents
                                Dim fname As Object = Path.Combine(Me.Paths.SourceFilePath, "JALRALOR.docx")
                                Dim confirmConversion As Object = System.Reflection.Missing.Value
                                Dim [readOnly] As Object = System.Reflection.Missing.Value
                                Dim AddToRecentFiles As Object = System.Reflection.Missing.Value
                                Dim PasswordDocument As Object = System.Reflection.Missing.Value
                                Dim PasswordTemplate As Object = System.Reflection.Missing.Value
                                Dim revert As Object = System.Reflection.Missing.Value
                                Dim WritePasswordDocument As Object = System.Reflection.Missing.Value
                                Dim WritePasswordTemplate As Object = System.Reflection.Missing.Value
                                Dim Format As Object = System.Reflection.Missing.Value
                                Dim Encoding As Object = System.Reflection.Missing.Value
                                Dim Visible As Object = System.Reflection.Missing.Value
                                Dim OpenAndRepair As Object = System.Reflection.Missing.Value
                                Dim DocumentDirection As Object = System.Reflection.Missing.Value
                                Dim NoEncodingDialog As Object = System.Reflection.Missing.Value
                                Dim XMLTransform As Object = System.Reflection.Missing.Value

                                Dim doc As Microsoft.Office.Interop.Word.Document = documents.Open(
                                    fname,
                                    confirmConversion,
                                    [readOnly],
                                    AddToRecentFiles,
                                    PasswordDocument,
                                    PasswordTemplate,
                                    revert,
                                    WritePasswordDocument,
                                    WritePasswordTemplate,
                                    Format,
                                    Encoding,
                                    Visible,
                                    OpenAndRepair,
                                    DocumentDirection,
                                    NoEncodingDialog,
                                    XMLTransform)

                                doc.ActiveWindow.View.Type = CType(AssignedUnits.My.Component.ApplicationManager.currentView, Microsoft.Office.Interop.Word.WdViewType)
                                If Not doc.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdReadingView Then
                                    AssignedUnits.My.Component.ApplicationManager.Application.ActiveDocument.ActiveWindow.View.Zoom.Percentage = AssignedUnits.My.Component.ApplicationManager.currentZoomPercent
                                End If

                                doc.Close(SaveChanges:=False, OriginalFormat:=System.Reflection.Missing.Value, RouteDocument:=System.Reflection.Missing.Value)   'Don't save the document
                                If Marshal.IsComObject(doc) Then Marshal.FinalReleaseComObject(doc)
                                GC.Collect()
                                GC.WaitForPendingFinalizers()
                                GC.Collect()
                                GC.WaitForPendingFinalizers()
                            End If

                            ' After any of the three restore paths, JALRALOR.docx is removed from
                            ' the recent-files list through the Registry helper.
                            Dim objRegistry As New Registry()
                            Call objRegistry.CleanRecentFiles("JALRALOR.docx")

                        End If


                    ' Any other state needs no work, and the method falls through to return True.
                    Case Else

                End Select

            Catch ex As WindowsApplicationException
                ' Exceptions that are already WindowsApplicationException are rethrown unchanged
                ' once the trace is closed.
                TraceHelp.FinTrace([GetType]().ToString(), "BeforeQuit")

                Throw
            Catch ex As Exception

                ' Every other exception is wrapped with the original as its inner exception,
                ' tagged with Manager_BeforeQuit_Error, written to the trace and thrown.
                Dim objWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
                objWinEx.ErrorNumber = enuExceptionNumber.Manager_BeforeQuit_Error

                Trace.TraceError("Error : " & objWinEx.ToString)

                TraceHelp.FinTrace([GetType]().ToString(), "BeforeQuit")

                Throw objWinEx
            Finally

            End Try

            ' Reached after the Ok path or an unhandled state, so the quit proceeds.
            TraceHelp.FinTrace([GetType]().ToString(), "BeforeQuit")

            Return True
        End Function

        ''' <summary>
        ''' Turns Word's ScreenUpdating back on after SuspendApplicationLayout. The Nothing check
        ''' covers a Word instance that has not been started, and any COM error is ignored.
        ''' </summary>
        Protected Overrides Sub ResumeApplicationLayout()
            ' Reprise de la redraw de l'application
            Try
                If (Not (AssignedUnits.My.Component.ApplicationManager.Application Is Nothing)) Then
                    AssignedUnits.My.Component.ApplicationManager.Application.ScreenUpdating = True
                End If
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Turns ScreenUpdating off so Word stops redrawing until ResumeApplicationLayout runs.
        ''' Errors are ignored, as in Resume.
        ''' </summary>
        Protected Overrides Sub SuspendApplicationLayout()
            ' Suspension de la redraw de l'application
            Try
                If (Not (AssignedUnits.My.Component.ApplicationManager.Application Is Nothing)) Then
                    AssignedUnits.My.Component.ApplicationManager.Application.ScreenUpdating = False
                End If
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Méthode permettant de mettre le focus sur l'application externe
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub SetFocusApplication()
            ' Focus is handled by the shared application manager, not by the current unit.
            AssignedUnits.My.Component.ApplicationManager.Activate()
        End Sub

        ''' <summary>
        ''' Each time a message box is shown, asks the application manager to close the wait dialog
        ''' with the AfterQuitExercice state.
        ''' </summary>
        Protected Overrides Sub MessageBoxOnShown(ByVal sender As Object, ByVal e As System.EventArgs)
            MyBase.MessageBoxOnShown(sender, e)

            AssignedUnits.My.Component.ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.AfterQuitExercice)

        End Sub

        Protected Overrides Sub MessageBoxOnClosed(ByVal sender As Object, ByVal e As System.EventArgs)
            MyBase.MessageBoxOnClosed(sender, e)

            ' With the option off, no dialog was started, so none is restarted.
            If Not pioOptions.UseWaitDialog Then Return

            ' Restarts the dialog for the recorded mode with the same arguments its step used:
            ' 2000 for GoToNextAU and StartAgainExercice, and 0 for the two test modes. A mode of
            ' None or AfterQuitExercice restarts nothing.
            Select Case (currentMode)

                Case WaitDialogManager.WaitDialogShowState.GoToNextAU
                    AssignedUnits.My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.GoToNextAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)

                Case WaitDialogManager.WaitDialogShowState.TestCurrentAU
                    AssignedUnits.My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.TestCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)

                Case WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU
                    AssignedUnits.My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)

                Case WaitDialogManager.WaitDialogShowState.StartAgainExercice
                    AssignedUnits.My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.StartAgainExercice, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)

                Case Else

            End Select

        End Sub


        Protected Overrides Sub ManageGoToNextAU()

            ' The pattern is the same in every step: record the mode, start the dialog, run the
            ' base step, then close the dialog. The close call is made even when the option is off
            ' and no dialog was started.
            If Me.pioOptions.UseWaitDialog Then
                Me.currentMode = WaitDialogManager.WaitDialogShowState.GoToNextAU
                AssignedUnits.My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.GoToNextAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)
            End If

            ' The base step runs with the dialog already on screen. If it shows a message box,
            ' MessageBoxOnShown and MessageBoxOnClosed hide the dialog and bring it back around
            ' that box.
            MyBase.ManageGoToNextAU()

            AssignedUnits.My.Component.ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.GoToNextAU)

        End Sub

        Protected Overrides Function ManageTestCurrentAU() As Boolean

            If Me.pioOptions.UseWaitDialog Then
                Me.currentMode = WaitDialogManager.WaitDialogShowState.TestCurrentAU
                AssignedUnits.My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.TestCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)
            End If
            ' The base test result is returned unchanged once the dialog is closed.
            Dim bResult As Boolean = MyBase.ManageTestCurrentAU

            AssignedUnits.My.Component.ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.TestCurrentAU)

            Return bResult
        End Function

        Protected Overrides Function ManageTestCompleteCurrentAU() As Boolean
            If Me.pioOptions.UseWaitDialog Then
                Me.currentMode = WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU
                AssignedUnits.My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 0, 1000)
            End If
            ' Same wrapping as ManageTestCurrentAU, but recorded under the TestCompleteCurrentAU
            ' mode.
            Dim bResult As Boolean = MyBase.ManageTestCompleteCurrentAU

            AssignedUnits.My.Component.ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.TestCompleteCurrentAU)

            Return bResult
        End Function

        Protected Overrides Sub FormsManagerOnStartAgain()
            If Me.pioOptions.UseWaitDialog Then
                ' Restarting the exercise uses the same first argument, 2000, as ManageGoToNextAU.
                Me.currentMode = WaitDialogManager.WaitDialogShowState.StartAgainExercice
                AssignedUnits.My.Component.ApplicationManager.StartWaitDialog(WaitDialogManager.WaitDialogShowState.StartAgainExercice, Resources.GetStringValue("Var_Wait_Title"), Resources.GetStringValue("Var_Wait_Caption"), 2000, 1000)
            End If

            MyBase.FormsManagerOnStartAgain()

            AssignedUnits.My.Component.ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.StartAgainExercice)

        End Sub

        Protected Overrides Sub FormsManagerOnQuit()

            ' No dialog is started for quitting; after the base quit, only the AfterQuitExercice
            ' dialog is closed.
            MyBase.FormsManagerOnQuit()

            AssignedUnits.My.Component.ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.AfterQuitExercice)

        End Sub

        ''' <summary>
        ''' Cette méthode est appelée depuis une autre AppDomain, elle permet de tracer une erreur dans la trace principale 
        ''' </summary>
        ''' <param name="SerializedException">Exception sérialisée au format Xml</param>
        ''' <remarks>
        ''' Cette méthode doit obligairement être dans cette classe car elle n'est appelée que pour la classe TOP du composant
        ''' </remarks>
        Private Sub ThrowException(ByVal SerializedException As String) Handles MyBase.ExceptionThrown

            ' Handles the base ExceptionThrown event by closing the wait dialog with the
            ' AfterQuitExercice state.
            AssignedUnits.My.Component.ApplicationManager.CloseWaitDialog(WaitDialogManager.WaitDialogShowState.AfterQuitExercice)

        End Sub
#End Region

#Region "Enum"
        Private Enum enuExceptionNumber As Integer
            ''' <summary>
            ''' Set as ErrorNumber on the WindowsApplicationException that BeforeQuit throws when it
            ''' wraps an unexpected error.
            ''' </summary>
            Manager_BeforeQuit_Error = 74522462
        End Enum
#End Region
    End Class

End Namespace
