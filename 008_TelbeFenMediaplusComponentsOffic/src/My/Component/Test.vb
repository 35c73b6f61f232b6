' Declares an empty class that cannot be inherited, and its private constructor stops other code
' from creating instances.
Option Strict On
Option Explicit On

#Region "#Test code"
Namespace My.Component
Friend NotInheritable Class Test
    Private Sub New()
    End Sub
End Class
End Namespace
#End Region
