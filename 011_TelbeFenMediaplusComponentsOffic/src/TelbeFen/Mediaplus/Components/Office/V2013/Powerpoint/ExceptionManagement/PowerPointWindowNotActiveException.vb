' Adds no members of its own; deriving from WindowsApplicationException lets the catch blocks that
' rethrow that type pass it on without wrapping.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits
Namespace Global.TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.ExceptionManagement

    Public Class PowerPointWindowNotActiveException
        Inherits TelbeFen.Common.Exceptions.WindowsApplicationException

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal message As String, ByVal innerEx As Exception)
            MyBase.New(message, innerEx)
        End Sub

    End Class

End Namespace
