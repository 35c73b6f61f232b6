' Provides the shared steps that an assigned unit's initialisation calls, and each returns an Ok
' ready state between an entry trace and an exit trace. Both methods follow one pattern. A
' WindowsApplicationException raised inside passes up unchanged after the exit trace. Any other
' exception is wrapped in a WindowsApplicationException that carries this class's error number,
' logged through Trace.TraceError and then thrown. The two methods share no state, and the code
' sets no order between them.
Option Explicit On
Option Strict On

Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Common
Imports System.Reflection
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.WordTools.DocumentTools
Imports System.ComponentModel
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Tools.OutlookTools

Namespace My.Component
Friend NotInheritable Class Init

    ''' <summary>
    ''' These error numbers are stamped on wrapped exceptions so callers can tell which step failed.
    ''' InitComplete uses the neighbouring 42506411 and 42506412, so new values must stay distinct
    ''' from those.
    ''' </summary>
    Friend Enum enuExceptionNumber
        Init_FinalTasks_Error = 42506410
        Init_CommonTasks_Error = 42506409
    End Enum

    Private Shared sharedDialogBox As New DialogBox

    ''' <summary>
    ''' Builds a new Ok ready state on each call. A caller sees failure only as an exception, which
    ''' is coded 42506409 when it is wrapped here.
    ''' </summary>
    Friend Shared Function CommonTasks() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace("Init", Reflection.MethodInfo.GetCurrentMethod().Name)
        Try


            TraceHelp.FinTrace("Init", Reflection.MethodInfo.GetCurrentMethod().Name, "Ok")
            Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("Init", Reflection.MethodInfo.GetCurrentMethod().Name)
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the original as the inner exception, so its
            ' details survive in the ToString text that is logged.
            Dim ErrorEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            ErrorEx = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de l'initialisation d'une AU", ex)
            ErrorEx.ErrorNumber = enuExceptionNumber.Init_CommonTasks_Error
            Trace.TraceError("Error : " + ErrorEx.ToString)
            TraceHelp.FinTrace("Init", Reflection.MethodInfo.GetCurrentMethod().Name)
            Throw ErrorEx
        End Try
    End Function

    ''' <summary>
    ''' Runs to finish the init of each question. It answers Ok; a failure shows only as an
    ''' exception coded 42506410.
    ''' </summary>
    Friend Shared Function FinalTasks() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace("Init", Reflection.MethodInfo.GetCurrentMethod().Name)
        Try

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' As in CommonTasks, the exit trace is written before rethrowing, so every entry trace
            ' gets a matching exit on the failure path too.
            TraceHelp.FinTrace("Init", Reflection.MethodInfo.GetCurrentMethod().Name)
            Throw
        Catch ex As Exception
            Dim ErrorEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            ErrorEx = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel Init.FinalTasks pour la finalisation de l'init de chaque question", ex)
            Trace.TraceError("Error : " + ErrorEx.ToString)
            TraceHelp.FinTrace("Init", Reflection.MethodInfo.GetCurrentMethod().Name)
            ErrorEx.ErrorNumber = enuExceptionNumber.Init_FinalTasks_Error
            Throw ErrorEx
        End Try

        ' This is reached only when the Try block completes without throwing. Unlike CommonTasks,
        ' the exit trace here passes no Ok status text.
        TraceHelp.FinTrace("Init", Reflection.MethodInfo.GetCurrentMethod().Name)
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

End Class
End Namespace
