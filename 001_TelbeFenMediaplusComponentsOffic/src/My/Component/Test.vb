' An empty class whose private constructor keeps code outside it from creating instances.
Namespace My.Component
Friend NotInheritable Class Test

    Private Sub New()
    End Sub

End Class
End Namespace
