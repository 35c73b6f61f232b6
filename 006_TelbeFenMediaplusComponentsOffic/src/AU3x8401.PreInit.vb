Partial Friend Class AU3x8401

    ''' <summary>
    ''' Initialisation de l'unité avant tout accès à Word (qui n'est pas encore vérifié) : le
    ''' nombre de paragraphes de référence est repris à zéro, InitComplete le relève sur le
    ''' document de cette exécution.
    ''' </summary>
    Private Sub PreInitWord()
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInitWord")
        documentManager = New Tools.DocumentManager
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInitWord")
    End Sub

End Class
