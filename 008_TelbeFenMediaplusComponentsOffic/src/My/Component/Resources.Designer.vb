Option Strict On
Option Explicit On


Namespace My.Component

    Friend NotInheritable Class Resources

        Private Shared getAuResources As Client.Plugin.Base.V1.AssignedUnit.ResourceManager = Nothing

        Public Sub New()
            MyBase.New()
        End Sub

        <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
        System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public Shared Property AuResources() As Client.Plugin.Base.V1.AssignedUnit.ResourceManager
            Get
                Return getAuResources
            End Get
            Set(ByVal value As Client.Plugin.Base.V1.AssignedUnit.ResourceManager)
                getAuResources = value
            End Set
        End Property

    End Class
End Namespace
