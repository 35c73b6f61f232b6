' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): a sheet's drawn objects
' (shapes, charts, controls), as plain state.
Namespace Global.Microsoft.Office.Interop.Excel

    Public Class Shape
        Public Property Name As String
        Public Property Type As Microsoft.Office.Core.MsoShapeType
        Public Property Visible As Object = -1
        Public Property Left As Single
        Public Property Top As Single
        Public Property Width As Single
        Public Property Height As Single
        Public Property Rotation As Single
        Public Property ZOrderPosition As Integer

        Public Sub Delete()
        End Sub
    End Class

    Public Class Shapes
        Inherits Collection(Of Shape)
    End Class

End Namespace
