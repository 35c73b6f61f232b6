' Provides the shared setup and teardown steps of an assigned unit. CommonTasks reports an Ok
' ready state. FinalTasks resets the current user's Office 15.0 ScreenTipScheme toolbar value to 0
' when that value exists. Both methods let a WindowsApplicationException pass through unchanged.
' Any other exception is written to the trace and rethrown inside a WindowsApplicationException
' that carries the method's own number from enuExceptionNumber.
Imports System.Threading
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Win32

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools

Namespace My.Component

    Friend NotInheritable Class Init
#Region "Enumerations"
        ''' <summary>
        ''' Error numbers put on the WindowsApplicationException built when a step fails, one for
        ''' each step.
        ''' </summary>
        Private Enum enuExceptionNumber As Integer
            Init_finaltasks_error = 74685750
            Init_commontasks_error = 74685751
        End Enum
#End Region


#Region "Méthodes privees"

#Region "FinalTasks"
        Friend Shared Sub FinalTasks()
            Dim RKey As RegistryKey = Nothing

            TraceHelp.DebutTrace("Init", "FinalTasks")
            Try
                System.Threading.Thread.Sleep(1000)
                ' The key is opened writable because SetValue needs write access. When the key is
                ' missing, OpenSubKey returns Nothing and no value is changed.
                RKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\Toolbars", True)
                If RKey IsNot Nothing Then
                    ' Réinit des info bulles
                    If RKey.GetValue("ScreenTipScheme") IsNot Nothing Then
                        ' The value is reset only when it already exists, so a missing
                        ' ScreenTipScheme is never created.
                        RKey.SetValue("ScreenTipScheme", 0, RegistryValueKind.DWord)
                    End If
                    RKey.Close()
                End If
                TraceHelp.FinTrace("Init", "FinalTasks")
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("Init", "FinalTasks")
                ' An exception that is already a WindowsApplicationException is rethrown as is, so
                ' its own error number survives.
                Throw
            Catch excepException As Exception
                Dim Ex As WindowsApplicationException
                Ex = New WindowsApplicationException("Une erreur est survenue durant l'appel de finalisation de l'init de la question", excepException)
                Ex.ErrorNumber = enuExceptionNumber.Init_finaltasks_error
                Trace.TraceError("Error : " & Ex.ToString)
                TraceHelp.FinTrace("Init", "FinalTasks")
                Throw Ex
            Finally
                RKey = Nothing
            End Try
        End Sub
#End Region

#Region "Commontasks"
        Friend Shared Function CommonTasks(resources As V1.ResourceManager) As AssignedUnit.ReadyState

            TraceHelp.DebutTrace("Init", "CommonTasks")
            Try

                TraceHelp.FinTrace("Init", "CommonTasks", "Ok")
                ' The Try body only builds the Ok ready state, so the catch blocks serve an error
                ' raised while building it.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("Init", "CommonTasks")
                Throw
            Catch excepException As Exception
                Dim Ex As WindowsApplicationException
                Ex = New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de l'initialisation d'une AU", excepException)
                Ex.ErrorNumber = enuExceptionNumber.Init_commontasks_error
                Trace.TraceError("Error : " & Ex.ToString)
                TraceHelp.FinTrace("Init", "CommonTasks")
                Throw Ex
            End Try
        End Function
#End Region
#End Region

    End Class
End Namespace
