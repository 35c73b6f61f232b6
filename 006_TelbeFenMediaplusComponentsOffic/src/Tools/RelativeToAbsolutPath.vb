Namespace Tools

    ''' <summary>
    ''' Chemins relatifs d'une unité rendus absolus : Initialize retient les ressources de l'unité
    ''' qui démarre, d'où ses chemins relatifs sont lus.
    ''' </summary>
    Friend NotInheritable Class RelativeToAbsolutPath

        Private Shared unitResources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager

        Private Sub New()
        End Sub

        ''' <summary>Retient les ressources de l'unité qui démarre (PreInit).</summary>
        Friend Shared Sub Initialize(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager)
            TraceHelp.DebutTrace("RelativeToAbsolutPath", "Initialize")
            unitResources = resources
            TraceHelp.FinTrace("RelativeToAbsolutPath", "Initialize")
        End Sub

    End Class

End Namespace
