' Closes this partial form from its Shown handler, so the window is dismissed the first time it is
' displayed.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits
Namespace Global.TelbeFen.Mediaplus.Components.Office.V2016.Word

    Partial Public Class GhostWindow

        Private Sub GhostWindow_Shown(sender As System.Object, e As System.EventArgs) Handles Me.Shown
            '[ALWAYS Keep this line]
            Me.Close()
        End Sub

    End Class

End Namespace
