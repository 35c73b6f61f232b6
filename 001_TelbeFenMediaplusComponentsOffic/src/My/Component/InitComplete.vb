' Holds the shared steps run when an assigned unit's initialisation completes, using the same
' pattern as Init. Each method traces entry, builds a new Ok ready state and traces exit with Ok.
' A WindowsApplicationException is rethrown untouched after the exit trace. Any other exception is
' wrapped with this class's own error number, logged with Trace.TraceError and thrown. The class
' has only shared members and keeps no state.
Option Explicit On
Option Strict On

Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Common
Imports System.Reflection
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.OutlookTools

Namespace My.Component
Friend NotInheritable Class InitComplete

    ''' <summary>
    ''' Codes 42506411 and 42506412 continue the range used by Init and identify which completion
    ''' step raised the wrapped exception.
    ''' </summary>
    Friend Enum enuExceptionNumber
        InitComplete_CommonTasks_Error = 42506411
        InitComplete_FinalTasks_Error = 42506412
    End Enum

    ''' <summary>
    ''' The private constructor stops the class from being instantiated, since every member is
    ''' shared.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Returns Ok, or raises an exception numbered 42506411 when the failure is not already an
    ''' application exception.
    ''' </summary>
    Friend Shared Function CommonTasks() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace("InitComplete", Reflection.MethodInfo.GetCurrentMethod().Name)
        Try


            TraceHelp.FinTrace("InitComplete", Reflection.MethodInfo.GetCurrentMethod().Name, "Ok")
            Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("InitComplete", Reflection.MethodInfo.GetCurrentMethod().Name)
            Throw
        Catch ex As Exception
            Dim ErrorEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            ErrorEx = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel du CommonTasks du Initcomplete d'une AU", ex)
            ErrorEx.ErrorNumber = enuExceptionNumber.InitComplete_CommonTasks_Error
            Trace.TraceError("Error : " + ErrorEx.ToString)
            TraceHelp.FinTrace("InitComplete", Reflection.MethodInfo.GetCurrentMethod().Name)
            Throw ErrorEx
        End Try
    End Function

    ''' <summary>
    ''' Has the same contract as CommonTasks but for the final step, and puts error number 42506412
    ''' on a wrapped failure.
    ''' </summary>
    Friend Shared Function FinalTasks() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace("InitComplete", Reflection.MethodInfo.GetCurrentMethod().Name)
        Try

            TraceHelp.FinTrace("InitComplete", Reflection.MethodInfo.GetCurrentMethod().Name, "Ok")
            Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("InitComplete", Reflection.MethodInfo.GetCurrentMethod().Name)
            Throw
        Catch ex As Exception
            Dim ErrorEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            ErrorEx = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel FinalTasks du InitComplete de chaque question", ex)
            ' Here the error is logged before its number is assigned, which is the reverse of the
            ' order in CommonTasks.
            Trace.TraceError("Error : " + ErrorEx.ToString)
            TraceHelp.FinTrace("InitComplete", Reflection.MethodInfo.GetCurrentMethod().Name)
            ErrorEx.ErrorNumber = enuExceptionNumber.InitComplete_FinalTasks_Error
            Throw ErrorEx
        End Try
    End Function

End Class
End Namespace
