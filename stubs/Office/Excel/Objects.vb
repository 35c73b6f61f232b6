' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): charts, pivot tables, lists,
' validation, conditional formats and the other objects the parts reach, as plain state.
Imports System.Xml.Linq

Namespace Global.Microsoft.Office.Interop.Excel

    Public Class Filter
    End Class

    Public Class Filters
    End Class

    Public Class AutoFilter
    End Class

    Public Class PivotTable
    End Class

    Public Class Validation
    End Class

    Public Class Slicer
    End Class

    Public Class SlicerItem
    End Class

    Public Class Points
    End Class

    Public Class Point
    End Class

    Public Class DataLabels
    End Class

    Public Class FormatCondition
    End Class

    Public Class FormatConditions
        Inherits Collection(Of FormatCondition)
    End Class

    Public Class Scenarios
    End Class

    Public Class Scenario
    End Class

    Public Class ChartGroups
    End Class

    Public Class ChartGroup
    End Class

    Public Class TickLabels
    End Class

    Public Class TextBox
    End Class

    Public Class [Error]
    End Class

    Public Class TableStyle
        Public Property Name As String
    End Class

    Public Class ModelTable
    End Class

    Public Class DrawingObjects
    End Class

    Public Class Borders
    End Class

    Public Class Border
    End Class

    Public Class ListObject
        Public Property Name As String
        Public Property TableStyle As Object = New TableStyle With {.Name = "TableStyleMedium2"}
        Public Property ShowTotals As Boolean
        Public Property Range As Range
        Public ReadOnly Property DataBodyRange As Range
            Get
                Return If(Range Is Nothing, Nothing, Range.Offset(1, 0).Resize(CInt(Range.Rows.Count) - 1))
            End Get
        End Property

        Public Sub Delete()
        End Sub
    End Class

    Public Class ListObjects
        Inherits Collection(Of ListObject)

        Public Function Add(Optional ByVal SourceType As Object = Nothing, Optional ByVal Source As Object = Nothing, Optional ByVal LinkSource As Object = Nothing, Optional ByVal XlListObjectHasHeaders As Object = Nothing, Optional ByVal Destination As Object = Nothing) As ListObject
            Dim item As New ListObject With {.Name = "Tableau" & (Count + 1), .Range = TryCast(Source, Range)}
            Items.Add(item)
            Return item
        End Function
    End Class

    ''' <summary>The query table's members (the interop's _QueryTable interface).</summary>
    Public Class _QueryTable
        Public Property Name As String
        Public Property Connection As Object
        Public Property Destination As Range
        Public ReadOnly Property WorkbookConnection As New WorkbookConnection()

        Public Function Refresh(Optional ByVal BackgroundQuery As Object = Nothing) As Boolean
            Return True
        End Function

        Public Sub Delete()
        End Sub
    End Class

    Public Class QueryTable
        Inherits _QueryTable
    End Class

    Public Class WorkbookConnection
        Public Property Name As String
    End Class

    Public Class QueryTables
        Inherits Collection(Of QueryTable)

        ''' <summary>A query from a connection ("TEXT;file", "URL;address") to a destination; its name is the source's file name.</summary>
        Public Function Add(ByVal Connection As Object, ByVal Destination As Range, Optional ByVal Sql As Object = Nothing) As QueryTable
            Dim source As String = CStr(Connection)
            Dim baseName As String = IO.Path.GetFileNameWithoutExtension(source.Substring(source.IndexOf(";"c) + 1))
            Dim item As New QueryTable With {.Connection = Connection, .Destination = Destination, .Name = baseName}
            item.WorkbookConnection.Name = baseName
            Items.Add(item)
            Return item
        End Function
    End Class

    Public Class PivotField
        Public Property Name As String
        Public Property Caption As String
        Public Property Orientation As Object
        Public Property Position As Object
        Public Property [Function] As Object
        Public Property NumberFormat As Object
    End Class

    Public Class PivotFields
        Inherits Collection(Of PivotField)
    End Class

    Public Class SparklineGroup
        Public Property Type As XlSparkType = XlSparkType.xlSparkLine
        Public Property SourceData As String
        Public Property Location As Range
    End Class

    Public Class SparklineGroups
        Inherits Collection(Of SparklineGroup)

        Public Function Add(ByVal Type As XlSparkType, ByVal SourceData As String) As SparklineGroup
            Dim item As New SparklineGroup With {.Type = Type, .SourceData = SourceData}
            Items.Add(item)
            Return item
        End Function
    End Class

    Public Class CustomView
        Public Property Name As String
        Public Property PrintSettings As Boolean = True
        Public Property RowColSettings As Boolean = True

        Public Sub Show()
        End Sub

        Public Sub Delete()
        End Sub
    End Class

    Public Class CustomViews
        Inherits Collection(Of CustomView)

        Public Function Add(ByVal ViewName As String, Optional ByVal PrintSettings As Object = Nothing, Optional ByVal RowColSettings As Object = Nothing) As CustomView
            Dim item As New CustomView With {.Name = ViewName}
            Items.Add(item)
            Return item
        End Function
    End Class

    Public Class CustomProperty
        Public Property Name As String
        Public Property Value As Object

        Public Sub Delete()
        End Sub
    End Class

    Public Class CustomProperties
        Inherits Collection(Of CustomProperty)

        Public Function Add(ByVal Name As String, ByVal Value As Object) As CustomProperty
            Dim item As New CustomProperty With {.Name = Name, .Value = Value}
            Items.Add(item)
            Return item
        End Function
    End Class

    Public Class ChartObject
        Public Property Name As String
        Public Property Left As Double
        Public Property Top As Double
        Public Property Width As Double
        Public Property Height As Double
        Public ReadOnly Property Chart As New Chart()
        Friend Parent As ChartObjects

        Public Sub Delete()
            Parent.Remove(Me)
        End Sub
    End Class

    Public Class ChartObjects
        Inherits Collection(Of ChartObject)

        ''' <summary>A new embedded chart at that place.</summary>
        Public Function Add(ByVal Left As Double, ByVal Top As Double, ByVal Width As Double, ByVal Height As Double) As ChartObject
            Dim item As New ChartObject With {.Name = "Graphique " & (Count + 1), .Left = Left, .Top = Top, .Width = Width, .Height = Height, .Parent = Me}
            Items.Add(item)
            Return item
        End Function

        Friend Sub Remove(ByVal item As ChartObject)
            Items.Remove(item)
        End Sub
    End Class

    Public Class PivotTables
        Inherits Collection(Of PivotTable)
    End Class

    ''' <summary>A cell style; Value is its name.</summary>
    Public Class Style
        Public Property Name As String

        Public ReadOnly Property Value As String
            Get
                Return Name
            End Get
        End Property
    End Class

    ''' <summary>A chart: its type, title, legend, series and axes.</summary>
    Public Class Chart
        Inherits _Chart
        Public Property ChartType As XlChartType = XlChartType.xlColumnClustered
        Public Property HasTitle As Boolean
        Public Property HasLegend As Boolean = True
        Public Property ChartStyle As Object = 201
        Public ReadOnly Property ChartTitle As New ChartTitle()
        Public ReadOnly Property Legend As New Legend()
        Private ReadOnly pioSeries As New SeriesCollection()

        ''' <summary>The chart's series, or one of them.</summary>
        Public Function SeriesCollection(Optional ByVal Index As Object = Nothing) As Object
            If Index Is Nothing OrElse TypeOf Index Is System.Reflection.Missing Then Return pioSeries
            Return pioSeries(Index)
        End Function

        Friend Function ToXml() As XElement
            Dim x As New XElement("Chart", New XAttribute("ChartType", CInt(ChartType)), New XAttribute("HasTitle", HasTitle), New XAttribute("Title", If(ChartTitle.Text, "")), New XAttribute("HasLegend", HasLegend))
            For Each item As Series In pioSeries
                x.Add(New XElement("Series", New XAttribute("Name", If(item.Name, "")), New XAttribute("Formula", If(item.Formula, ""))))
            Next
            Return x
        End Function

        Friend Sub FromXml(ByVal x As XElement)
            ChartType = CType(CInt(x.Attribute("ChartType").Value), XlChartType)
            HasTitle = CBool(x.Attribute("HasTitle").Value)
            ChartTitle.Text = x.Attribute("Title").Value
            HasLegend = CBool(x.Attribute("HasLegend").Value)
            For Each s As XElement In x.Elements("Series")
                pioSeries.NewSeries().Name = s.Attribute("Name").Value
                pioSeries(pioSeries.Count).Formula = s.Attribute("Formula").Value
            Next
        End Sub
    End Class

    ''' <summary>The chart's members (the interop's _Chart interface): its area and its axes.</summary>
    Public Class _Chart
        Private ReadOnly pioAxes As New Dictionary(Of String, Axis)
        Public ReadOnly Property ChartArea As New ChartArea()

        ''' <summary>An axis of the chart (category or value, primary or secondary).</summary>
        Public Function Axes(Optional ByVal Type As Object = Nothing, Optional ByVal AxisGroup As Object = Nothing) As Object
            Dim key As String = CInt(If(Type, XlAxisType.xlValue)) & "|" & CInt(If(AxisGroup, XlAxisGroup.xlPrimary))
            If Not pioAxes.ContainsKey(key) Then pioAxes(key) = New Axis()
            Return pioAxes(key)
        End Function
    End Class

    Public Class ChartArea
        Public ReadOnly Property Font As New Font()
    End Class

    Public Class ChartTitle
        Public Property Text As String
    End Class

    Public Class Legend
        Public Property Position As XlLegendPosition = XlLegendPosition.xlLegendPositionRight
    End Class

    Public Class Series
        Public Property Name As String
        ''' <summary>=SERIES(name,categories,values,order)</summary>
        Public Property Formula As String
        Public Property HasDataLabels As Boolean
    End Class

    Public Class SeriesCollection
        Inherits Collection(Of Series)

        Public Function NewSeries() As Series
            Dim item As New Series With {.Name = "Série" & (Count + 1)}
            Items.Add(item)
            Return item
        End Function
    End Class

    Public Class Axis
        Public Property MajorUnit As Double = 1
        Public Property MajorUnitIsAuto As Boolean = True
        Public Property TickLabelPosition As XlTickLabelPosition = XlTickLabelPosition.xlTickLabelPositionNextToAxis
        Public Property CategoryNames As Object
    End Class

End Namespace
