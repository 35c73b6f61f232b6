' Holds a single shared ResourceManager that callers set and read, so every reader gets the same
' instance until it is replaced; it starts as Nothing.
Namespace My.Component
Friend NotInheritable Class Resources

    Private Shared getAuResources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager = Nothing

    Public Shared Property AuResources() As TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager
        Get
            Return getAuResources
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager)
            getAuResources = value
        End Set
    End Property

End Class
End Namespace
