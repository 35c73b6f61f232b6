' Sealed class whose only constructor is private, so nothing else creates instances.
Namespace My.Component

    Friend NotInheritable Class Test

        Private Sub New()
        End Sub

    End Class
End Namespace
