' Stand-in for Office's shared object model (Microsoft.Office.Core): the members part 007 (PowerPoint
' 2016) reaches that the shared stand-in did not hold yet: a fill's gradient stops, a picture's crop
' and a document's signatures.
Namespace Global.Microsoft.Office.Core

    Partial Public Class ColorFormat
        ''' <summary>A colour of its own (a gradient stop's), not part of a text.</summary>
        Public Sub New()
            MyBase.New(New TextRange2(" "), "Color")
        End Sub

        ''' <summary>Lighter (up to 1) or darker (down to -1) than the colour itself.</summary>
        Public Property Brightness As Single
            Get
                Return Read("Brightness", 0.0F, -2.0F)
            End Get
            Set(value As Single)
                Write("Brightness", value)
            End Set
        End Property
    End Class

    ''' <summary>The stops of a gradient fill, in order (1-based).</summary>
    Partial Public Class GradientStops
        Implements IEnumerable

        Private ReadOnly items As New List(Of GradientStop)

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As GradientStop
            Get
                Return items(Index - 1)
            End Get
        End Property

        ''' <summary>A stop of that colour at that position (0 to 1), at Index or in position order.</summary>
        Public Sub Insert(RGB As Integer, Position As Single, Optional Transparency As Single = 0, Optional Index As Integer = -1)
            Dim stopAt As New GradientStop With {.Position = Position, .Transparency = Transparency}
            stopAt.Color.RGB = RGB
            If Index < 1 Then Index = items.FindAll(Function(s) s.Position <= Position).Count + 1
            items.Insert(Math.Min(Index - 1, items.Count), stopAt)
        End Sub

        Public Sub Delete(Optional Index As Integer = -1)
            items.RemoveAt(If(Index < 1, items.Count, Index) - 1)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    Partial Public Class GradientStop
        Public ReadOnly Property Color As New ColorFormat()
        Public Property Position As Single
        Public Property Transparency As Single
    End Class

    ''' <summary>How a picture is cropped: the size of the whole picture and where it sits.</summary>
    Partial Public Class Crop
        Public Property PictureWidth As Single
        Public Property PictureHeight As Single
    End Class

    ''' <summary>The digital signatures of a document, and whether their pane is shown.</summary>
    Partial Public Class SignatureSet
        Implements IEnumerable

        Private ReadOnly items As New List(Of Object)

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Public Property ShowSignaturesPane As Boolean

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

End Namespace
