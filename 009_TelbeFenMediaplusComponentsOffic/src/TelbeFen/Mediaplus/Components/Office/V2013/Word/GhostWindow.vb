Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits
Namespace Global.TelbeFen.Mediaplus.Components.Office.V2013.Word
''' <summary>
''' Classe de la fenêtre invisible permettant au Add-in de se connecter au Word courant
''' </summary>
Public Class GhostWindow
    ''' <summary>
    ''' Shown fires after the window is first displayed, so the window closes itself right after it
    ''' appears.
    ''' </summary>
    Sub New()
        InitializeComponent()
    End Sub
   
    ''' <summary>
    ''' Ferme la fenêtre invisible dés qu'elle est affichée
    ''' </summary>
    Private Sub GhostWindow_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Kill itself. May raise an error , needs to be handled in calling code.
        Me.Close()
    End Sub
End Class
End Namespace
