Namespace Global.TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint
''' <summary>
''' Fenêtre fantôme de 5x5 sans bordure : affichée un instant pour que PowerPoint puisse ensuite
''' reprendre le premier plan (Manager.ShowApplication).
''' </summary>
Public Class GhostWindow
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Me.SuspendLayout()
        Me.ClientSize = New System.Drawing.Size(5, 5)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "GhostWindow"
        Me.Text = "GhostWindow"
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Se ferme dès son premier affichage.
    ''' </summary>
    Private Sub GhostWindow_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Me.Close()
    End Sub
End Class
End Namespace
