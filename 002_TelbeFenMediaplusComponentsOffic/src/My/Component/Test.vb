Option Strict On
Option Explicit On

Namespace My.Component

    Friend NotInheritable Class Test

        ''' <summary>
        ''' Being private, this constructor stops code outside the class from creating instances.
        ''' </summary>
        Private Sub New()
        End Sub

    End Class

End Namespace
