' Stand-in for the client SDK's TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms: the message the
' client shows for a ready state, its wait dialog, and the HTML container that plays the animated
' assigned units (a WinForms form standing in for the hosted browser and its Flash player).
Imports System.Threading
Imports System.Windows.Forms

Namespace Global.TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

    ''' <summary>A message box the client shows: title, text, buttons and icon.</summary>
    Public Class MessageBoxContent
        Public Property Message As String
        Public Property Title As String
        Public Property Buttons As MessageBoxButtons = MessageBoxButtons.OK
        Public Property Icon As MessageBoxIcon = MessageBoxIcon.None
    End Class

    ''' <summary>
    ''' A modeless "please wait" window, shown on its own thread once waitToDisplay milliseconds have
    ''' passed and kept at least minimalDisplay milliseconds once shown.
    ''' </summary>
    Public Class WaitDialogManager
        Implements IDisposable

        ''' <summary>The operation a wait dialog stands for (the synonyms the parts use are listed in stubs/Client/README.md).</summary>
        Public Enum WaitDialogShowState
            None = 0
            GoToNextAU = 1
            TestCurrentAU = 2
            TestCompleteCurrentAU = 3
            StartAgainExercice = 4
            ''' <summary>Closes whatever dialog is open.</summary>
            AfterQuitExercice = 5
        End Enum

        Private ReadOnly pioLock As New Object
        Private pioState As WaitDialogShowState = WaitDialogShowState.None
        Private pioForm As Form
        Private pioLabel As Label
        Private pioShownAt As DateTime
        Private pioMinimalDisplay As Integer
        Private pioCancelled As Boolean
        Private pioStepCount As Integer
        Private pioStep As Integer

        Public Sub StartSplashScreen(ByVal state As WaitDialogShowState, ByVal title As String, ByVal text As String, ByVal waitToDisplay As Integer, ByVal minimalDisplay As Integer)
            CloseSplashScreen(WaitDialogShowState.AfterQuitExercice)
            SyncLock pioLock
                pioState = state
                pioCancelled = False
                pioMinimalDisplay = minimalDisplay
            End SyncLock
            Dim t As New Thread(Sub() ShowAfter(title, text, waitToDisplay))
            t.IsBackground = True
            t.SetApartmentState(ApartmentState.STA)
            t.Start()
        End Sub

        Private Sub ShowAfter(ByVal title As String, ByVal text As String, ByVal waitToDisplay As Integer)
            Thread.Sleep(Math.Max(0, waitToDisplay))
            Dim f As Form
            SyncLock pioLock
                If pioCancelled Then Return
                f = New Form With {.Text = title, .Width = 320, .Height = 120, .ShowInTaskbar = False, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen}
                pioLabel = New Label With {.Text = text, .Dock = DockStyle.Fill}
                f.Controls.Add(pioLabel)
                pioForm = f
                pioShownAt = DateTime.Now
            End SyncLock
            Try
                Application.Run(f)
            Catch ex As Exception
                Trace.TraceWarning("Wait dialog: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Closes the dialog when it was started for that operation (AfterQuitExercice closes any);
        ''' True when it is closed.
        ''' </summary>
        Public Function CloseSplashScreen(ByVal state As WaitDialogShowState) As Boolean
            Dim f As Form
            SyncLock pioLock
                If state <> WaitDialogShowState.AfterQuitExercice AndAlso state <> pioState Then Return False
                pioCancelled = True
                pioState = WaitDialogShowState.None
                f = pioForm
                pioForm = Nothing
            End SyncLock
            If f IsNot Nothing Then
                Dim left As Integer = pioMinimalDisplay - CInt((DateTime.Now - pioShownAt).TotalMilliseconds)
                If left > 0 Then Thread.Sleep(left)
                Try
                    f.Invoke(New MethodInvoker(AddressOf f.Close))
                Catch ex As Exception
                    Trace.TraceWarning("Wait dialog: " & ex.Message)
                End Try
            End If
            Return True
        End Function

        ''' <summary>The number of steps the operation takes: each status text that follows shows its step.</summary>
        Public Sub SetStepCount(ByVal count As Integer)
            SyncLock pioLock
                pioStepCount = count
                pioStep = 0
            End SyncLock
        End Sub

        Public Sub UpdateStatusText(ByVal text As String)
            SyncLock pioLock
                If pioStepCount > 0 Then
                    pioStep = Math.Min(pioStep + 1, pioStepCount)
                    text = String.Format("{0} ({1}/{2})", text, pioStep, pioStepCount)
                End If
                If pioLabel IsNot Nothing AndAlso pioLabel.IsHandleCreated Then pioLabel.BeginInvoke(New MethodInvoker(Sub() pioLabel.Text = text))
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            CloseSplashScreen(WaitDialogShowState.AfterQuitExercice)
        End Sub

    End Class

    ''' <summary>
    ''' The window of an animated assigned unit. It loads the animation's page and answers the Flash
    ''' player's GetVariable and SetVariable: the animation's variables hold what the learner played.
    ''' </summary>
    Public Class HtmlContainerManager
        Implements IDisposable

        Private ReadOnly pioForm As Form
        Private ReadOnly pioPage As Label
        Private ReadOnly pioVariables As New Dictionary(Of String, Object)(StringComparer.Ordinal)
        Private Shared pioOpen As HtmlContainerManager

        Public Sub New()
            pioForm = New Form With {.Width = 800, .Height = 600, .StartPosition = FormStartPosition.CenterScreen}
            pioPage = New Label With {.Dock = DockStyle.Fill}
            pioForm.Controls.Add(pioPage)
            pioOpen = Me
        End Sub

        ''' <summary>The container created last and not yet disposed (as the desktop shows it).</summary>
        Public Shared ReadOnly Property Open As HtmlContainerManager
            Get
                Return pioOpen
            End Get
        End Property

        Public ReadOnly Property Form As Form
            Get
                Return pioForm
            End Get
        End Property

        ''' <summary>The local file of the page loaded last.</summary>
        Public ReadOnly Property ContentPath As String

        Public Sub SetCaption(ByVal caption As String)
            pioForm.Text = caption
        End Sub

        ''' <summary>Loads the page (a file path or file: URL); a missing page is an error. A new page starts with no variables.</summary>
        Public Sub SetContentPath(ByVal path As String)
            Dim local As String = path
            Dim uri As Uri = Nothing
            If Uri.TryCreate(path, UriKind.Absolute, uri) AndAlso uri.IsFile Then local = uri.LocalPath
            If Not File.Exists(local) Then Throw New FileNotFoundException("The page of the animation is missing.", local)
            _ContentPath = local
            pioVariables.Clear()
            pioPage.Text = local
        End Sub

        ''' <summary>Calls a member of an element of the page: the Flash player's GetVariable(name) and SetVariable(name, value).</summary>
        Public Function InvokeMember(ByVal elementId As String, ByVal memberName As String, ByVal ParamArray args() As Object) As Object
            If ContentPath Is Nothing Then Throw New InvalidOperationException("No page is loaded.")
            Dim name As String = CStr(args(0))
            Select Case memberName
                Case "GetVariable"
                    Dim value As Object = Nothing
                    pioVariables.TryGetValue(name, value)
                    Return value
                Case "SetVariable"
                    pioVariables(name) = args(1)
                    Return Nothing
            End Select
            Throw New MissingMemberException(elementId, memberName)
        End Function

        Public Sub Show()
            pioForm.Show()
        End Sub

        Public Sub Hide()
            pioForm.Hide()
        End Sub

        Public Sub Close()
            pioForm.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            pioForm.Dispose()
            If pioOpen Is Me Then pioOpen = Nothing
        End Sub

    End Class

End Namespace
