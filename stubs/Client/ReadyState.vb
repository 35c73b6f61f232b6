' Stand-in for the client SDK's TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit: the state an
' assigned unit's phase answers, with the message the client shows for it.
Namespace Global.TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit

    Public Class ReadyState

        ''' <summary>The states a phase can answer (the synonyms the parts use are listed in stubs/Client/README.md).</summary>
        Public Enum EnuReadyState
            ''' <summary>No state: what a part's TestComplete.CommonTasks answers when the application is gone.</summary>
            None = 0
            ''' <summary>The phase succeeded: the client goes on.</summary>
            Ok = 1
            ''' <summary>The client shows the message and the learner starts the step again.</summary>
            ShowDialogAndStartAgain = 2
            ''' <summary>The client shows the message; the learner's work is tested with a comment.</summary>
            CancelWithComment = 3
            ''' <summary>The client shows the message and waits for the learner to act.</summary>
            ShowDialogAndWaitForManualAction = 4
            ''' <summary>The client shows the message and leaves the exercise at once.</summary>
            ShowDialogAndImmediateExit = 5
            ''' <summary>The client shows the message and leaves the exercise.</summary>
            ShowDialogAndExit = 6
            ''' <summary>The client shows the message and runs PreTest again once the learner has acted.</summary>
            ShowMessageAndStartPreTestAgain = 7
            ''' <summary>The client shows the message without a dialog and waits for the learner to act.</summary>
            ShowMessageAndWaitForManualAction = 8
            ''' <summary>The client shows the message and goes to the next assigned unit.</summary>
            ShowDialogAndGoToNextAU = 9
            ''' <summary>The phase failed.</summary>
            Ko = 10
        End Enum

        Private ReadOnly pioState As EnuReadyState
        Private ReadOnly pioContent As V1.Forms.MessageBoxContent

        ''' <summary>A phase that succeeded: every caller returns it after tracing "Ok".</summary>
        Public Sub New()
            Me.New(EnuReadyState.Ok)
        End Sub

        Public Sub New(ByVal state As EnuReadyState)
            pioState = state
        End Sub

        Public Sub New(ByVal state As EnuReadyState, ByVal content As V1.Forms.MessageBoxContent)
            pioState = state
            pioContent = content
        End Sub

        Public ReadOnly Property ReadyState As EnuReadyState
            Get
                Return pioState
            End Get
        End Property

        ''' <summary>The message the client shows with this state, if any.</summary>
        Public ReadOnly Property MessageBoxContent As V1.Forms.MessageBoxContent
            Get
                Return pioContent
            End Get
        End Property

        Public ReadOnly Property Self As ReadyState
            Get
                Return Me
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return pioState.ToString()
        End Function
    End Class

End Namespace
