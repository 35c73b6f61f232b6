Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1.Application
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.V1.Plugin
Namespace My.Component

    ''' <summary>
    ''' Both steps of this phase report Ready. Their catch blocks only run if tracing or building
    ''' the ReadyState throws.
    ''' </summary>
    Friend NotInheritable Class InitComplete

#Region "Enumerations"
        ''' <summary>
        ''' Continues the error-number sequence of Init (74685750 and 74685751) and comes before
        ''' PreInit (74685754 onward).
        ''' </summary>
        Private Enum enuExceptionNumber As Integer
            ''' <summary>
            ''' Assigned only to the wrapper CommonTasks throws when a failure is not already a
            ''' WindowsApplicationException.
            ''' </summary>
            InitComplete_commontasks_error = 74685752
            ''' <summary>
            ''' Plays the same role for FinalTasks.
            ''' </summary>
            InitComplete_finaltasks_error = 74685753
        End Enum
#End Region

#Region "Méthodes privees"
#Region "Commontasks"
        Friend Shared Function CommonTasks() As AssignedUnit.ReadyState
            ' Each exit path below closes this trace with FinTrace, passing "Ok" on success and no
            ' status on failure.
            TraceHelp.DebutTrace("InitComplete", "CommonTasks")
            Try

                TraceHelp.FinTrace("InitComplete", "CommonTasks", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                ' An exception that is already a WindowsApplicationException is rethrown
                ' unchanged, keeping its own number and stack trace, and is not traced as an error
                ' here.
                TraceHelp.FinTrace("InitComplete", "CommonTasks")
                Throw
            Catch excepException As Exception
                ' This Catch must stay after the WindowsApplicationException one: the first
                ' matching Catch runs, so reversing them would rewrap errors that already carry a
                ' number.
                Dim Ex As WindowsApplicationException
                Ex = New WindowsApplicationException("Une erreur est survenue durant l'appel du CommonTasks du Initcomplete d'une AU", excepException)
                ' The number is assigned before the error is traced, the reverse of the order in
                ' FinalTasks.
                Ex.ErrorNumber = enuExceptionNumber.InitComplete_commontasks_error
                Trace.TraceError("Error : " & Ex.ToString)
                TraceHelp.FinTrace("InitComplete", "CommonTasks")
                ' The wrapper holds the original failure as its inner exception, so the caller
                ' still sees the root cause.
                Throw Ex
            End Try
        End Function
#End Region

#Region "FinalTasks"
        ''' <summary>
        ''' Same shape as CommonTasks; it differs only in its message text and in where the error
        ''' number is set.
        ''' </summary>
        Friend Shared Function FinalTasks() As AssignedUnit.ReadyState
            TraceHelp.DebutTrace("InitComplete", "FinalTasks")
            Try

                TraceHelp.FinTrace("InitComplete", "FinalTasks", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("InitComplete", "FinalTasks")
                Throw
            Catch excepException As Exception
                Dim Ex As WindowsApplicationException
                Ex = New WindowsApplicationException("Une erreur est survenue durant l'appel FinalTasks du InitComplete de chaque question", excepException)
                Trace.TraceError("Error : " & Ex.ToString)
                TraceHelp.FinTrace("InitComplete", "FinalTasks")
                ' Here the number is set after the error is traced, but still before Throw, so the
                ' caller always receives it.
                Ex.ErrorNumber = enuExceptionNumber.InitComplete_finaltasks_error
                Throw Ex
            End Try
        End Function
#End Region
#End Region

    End Class
End Namespace
