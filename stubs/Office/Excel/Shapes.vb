' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): a sheet's drawn objects
' (shapes, charts, controls), as plain state.
Imports System.Xml.Linq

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
        Public ReadOnly Property PictureFormat As PictureFormat
        Public ReadOnly Property Fill As New FillFormat()

        Public Sub New()
            PictureFormat = New PictureFormat(Me)
        End Sub

        Friend Parent As Shapes
        ''' <summary>The chart of a chart shape.</summary>
        Public Property Chart As Chart

        Public Sub Delete()
            Parent.Remove(Me)
        End Sub

        ''' <summary>Scales the height by the factor, from the picture's own size or from the shape's.</summary>
        Public Sub ScaleHeight(ByVal Factor As Single, ByVal RelativeToOriginalSize As Microsoft.Office.Core.MsoTriState, Optional ByVal Scale As Object = Nothing)
            ' The Scale argument is ignored in this stub and only Height changes, whereas Excel
            ' uses Scale to choose which part of the shape stays fixed while it resizes.
            Height = Factor * If(RelativeToOriginalSize = Microsoft.Office.Core.MsoTriState.msoTrue, PictureFormat.Crop.PictureHeight, Height)
        End Sub

        Public Sub ScaleWidth(ByVal Factor As Single, ByVal RelativeToOriginalSize As Microsoft.Office.Core.MsoTriState, Optional ByVal Scale As Object = Nothing)
            Width = Factor * If(RelativeToOriginalSize = Microsoft.Office.Core.MsoTriState.msoTrue, PictureFormat.Crop.PictureWidth, Width)
        End Sub
    End Class

    Public Class Shapes
        Inherits Collection(Of Shape)

        ''' <summary>A new embedded chart, as a shape.</summary>
        Public Function AddChart(Optional ByVal XlChartType As Object = Nothing, Optional ByVal Left As Object = Nothing, Optional ByVal Top As Object = Nothing, Optional ByVal Width As Object = Nothing, Optional ByVal Height As Object = Nothing) As Shape
            ' Left, Top, Width and Height are ignored in this stub, so the chart shape keeps zero
            ' position and size, whereas Excel places and sizes the new chart by them.
            Dim item As New Shape With {.Name = "Chart " & (Count + 1), .Type = Microsoft.Office.Core.MsoShapeType.msoChart, .Parent = Me, .ZOrderPosition = Count + 1}
            item.Chart = New Chart()
            If XlChartType IsNot Nothing AndAlso Not TypeOf XlChartType Is System.Reflection.Missing Then item.Chart.ChartType = CType(CInt(XlChartType), XlChartType)
            Items.Add(item)
            Return item
        End Function

        ''' <summary>The shapes as the workbook's file keeps them.</summary>
        Friend Iterator Function ToXml() As IEnumerable(Of XElement)
            For Each item As Shape In Items
                Yield New XElement("Shape", New XAttribute("Name", item.Name), New XAttribute("Type", CInt(item.Type)), New XAttribute("Left", item.Left), New XAttribute("Top", item.Top),
                                   New XAttribute("Width", item.Width), New XAttribute("Height", item.Height), New XAttribute("Rotation", item.Rotation), New XAttribute("ColorType", CInt(item.PictureFormat.ColorType)))
            Next
        End Function

        Friend Sub FromXml(ByVal x As XElement)
            Dim number As Func(Of String, Single) = Function(name) Single.Parse(x.Attribute(name).Value, Globalization.CultureInfo.InvariantCulture)
            Dim item As New Shape With {.Name = x.Attribute("Name").Value, .Type = CType(CInt(x.Attribute("Type").Value), Microsoft.Office.Core.MsoShapeType),
                .Left = number("Left"), .Top = number("Top"), .Width = number("Width"), .Height = number("Height"), .Rotation = number("Rotation"), .ZOrderPosition = Count + 1, .Parent = Me}
            item.PictureFormat.ColorType = CType(CInt(x.Attribute("ColorType").Value), Microsoft.Office.Core.MsoPictureColorType)
            Items.Add(item)
        End Sub
    End Class

    ''' <summary>A picture's color rendering and its crop.</summary>
    Public Class PictureFormat
        Public Property ColorType As Microsoft.Office.Core.MsoPictureColorType = Microsoft.Office.Core.MsoPictureColorType.msoPictureAutomatic
        Public ReadOnly Property Crop As Crop

        Friend Sub New(ByVal shape As Shape)
            Crop = New Crop(shape)
        End Sub
    End Class

    ''' <summary>A picture's crop: the picture's own size is the shape's until it is cropped.</summary>
    Public Class Crop
        Private ReadOnly pioShape As Shape
        Private pioWidth As Single?
        Private pioHeight As Single?

        Friend Sub New(ByVal shape As Shape)
            pioShape = shape
        End Sub

        Public Property PictureWidth As Single
            Get
                Return If(pioWidth, pioShape.Width)
            End Get
            Set(ByVal value As Single)
                pioWidth = value
            End Set
        End Property

        Public Property PictureHeight As Single
            Get
                Return If(pioHeight, pioShape.Height)
            End Get
            Set(ByVal value As Single)
                pioHeight = value
            End Set
        End Property
    End Class

End Namespace
