Option Strict On
Option Explicit On

Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit

Namespace My.Component

    Friend NotInheritable Class Resources

        Private Shared getAuResources As ResourceManager = Nothing

        Public Shared Property AuResources As ResourceManager
            Get
                Return Resources.getAuResources
            End Get
            Set(value As ResourceManager)
                Resources.getAuResources = value
            End Set
        End Property

    End Class
End Namespace
