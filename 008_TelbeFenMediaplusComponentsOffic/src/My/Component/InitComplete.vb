' Provides two completion steps, CommonTasks and FinalTasks, that trace their start and end
' through TraceHelp and report a ReadyState of Ok. Any exception that is not already a
' WindowsApplicationException is wrapped in one with a step-specific ErrorNumber and logged
' through Trace before being thrown. One that already is of that type is passed on unchanged.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Namespace My.Component

Friend NotInheritable Class InitComplete
    ''' <summary>
    ''' These values go into the ErrorNumber of the wrapping exception, so each step's failure can
    ''' be told apart.
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>InitComplete_CommonTasks_Error = 44506813</summary>
        InitComplete_CommonTasks_Error = 44506813
        ''' <summary>InitComplete_FinalTasks_Error = 44506814</summary>
        InitComplete_FinalTasks_Error = 44506814
    End Enum


    ''' <summary>CommonTasks</summary>
    Friend Shared Function CommonTasks() As ReadyState
        TraceHelp.DebutTrace("InitComplete", "CommonTasks")
        Try
            TraceHelp.FinTrace("InitComplete", "CommonTasks", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            ' A bare Throw rethrows the same exception with its stack trace intact. Only the
            ' closing trace call is added here.
            TraceHelp.FinTrace("InitComplete", "CommonTasks")
            Throw
        Catch ex As Exception
            Dim JalralorEx As New WindowsApplicationException("Une erreur est survenue durant l'appel du CommonTasks du Initcomplete d'une AU", ex)
            ' The number is set before the error is logged here. FinalTasks sets it after logging.
            JalralorEx.ErrorNumber = enuExceptionNumber.InitComplete_CommonTasks_Error
            Trace.TraceError("Error : " & JalralorEx.ToString)
            TraceHelp.FinTrace("InitComplete", "CommonTasks")
            Throw JalralorEx
        End Try
    End Function

    ''' <summary>FinalTasks</summary>
    Friend Shared Function FinalTasks() As ReadyState
        TraceHelp.DebutTrace("InitComplete", "FinalTasks")
        Try
            TraceHelp.FinTrace("InitComplete", "FinalTasks", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace("InitComplete", "FinalTasks")
            Throw
        Catch ex As Exception
            Dim JalralorEx As New WindowsApplicationException("Une erreur est survenue durant l'appel FinalTasks du InitComplete de chaque question", ex)
            Trace.TraceError("Error : " & JalralorEx.ToString)
            TraceHelp.FinTrace("InitComplete", "FinalTasks")
            ' ErrorNumber is assigned after the trace output and before the throw, unlike in
            ' CommonTasks.
            JalralorEx.ErrorNumber = enuExceptionNumber.InitComplete_FinalTasks_Error
            Throw JalralorEx
        End Try
    End Function

End Class
End Namespace
