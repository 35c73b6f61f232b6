' A form that closes itself from its Shown handler, so it appears only for an instant.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits
Namespace Global.TelbeFen.Mediaplus.Components.Office.V2013.Excel
Public Class GhostWindow

    Private Sub GhostWindow_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Me.Close()
    End Sub
End Class
End Namespace
