' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): charts, pivot tables, lists,
' validation, conditional formats and the other objects the parts reach, as plain state.
Imports System.Xml.Linq

Namespace Global.Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' Excel's Filter has members (such as On and Criteria1), but this stub's Filter has none, and
    ''' neither do Filters, AutoFilter, PivotTable, Validation, Slicer and SlicerItem below.
    ''' </summary>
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

    ''' <summary>A point of a series: its value's place (1-based) and its data label.</summary>
    Public Class Point
        Friend ReadOnly Index As Integer
        Public Property HasDataLabel As Boolean
        Public ReadOnly Property Border As New Border()
        Public ReadOnly Property Format As New ChartFormat()
        ''' <summary>S(series' order)P(point's place), as Excel names a selected point.</summary>
        Public ReadOnly Property Name As String

        Friend Sub New(ByVal order As Integer, ByVal index As Integer)
            Me.Index = index
            Name = "S" & order & "P" & index
            DataLabel = New DataLabel(Me)
        End Sub

        Public ReadOnly Property DataLabel As DataLabel

        Public Function ApplyDataLabels(Optional ByVal Type As Object = Nothing) As Object
            HasDataLabel = Type Is Nothing OrElse TypeOf Type Is System.Reflection.Missing OrElse CInt(Type) <> XlDataLabelsType.xlDataLabelsShowNone
            Return True
        End Function
    End Class

    Public Class Points
        Inherits Collection(Of Point)

        Friend Sub New(ByVal points As IEnumerable(Of Point))
            Items.AddRange(points)
        End Sub
    End Class

    ''' <summary>A point's label: where it stands (Top follows its place and its position) and what it shows.</summary>
    Public Class DataLabel
        Private ReadOnly pioPoint As Point

        Friend Sub New(ByVal point As Point)
            pioPoint = point
        End Sub

        ''' <summary>Outside the end of a column by default, as Excel places a clustered column's labels.</summary>
        Public Property Position As XlDataLabelPosition = XlDataLabelPosition.xlLabelPositionOutsideEnd
        Public Property ShowCategoryName As Boolean
        Public Property NumberFormat As String = "General"

        ''' <summary>
        ''' Top comes from a fixed formula of the point's place and its Position, with 20 + 12 ×
        ''' index plus a shift per position. For the second point outside the end, that gives 20 +
        ''' 24 − 14 = 30. Excel instead reports where the label is actually drawn in the chart's
        ''' layout.
        ''' </summary>
        Public ReadOnly Property Top As Double
            Get
                Dim shift As Double
                Select Case Position
                    Case XlDataLabelPosition.xlLabelPositionOutsideEnd : shift = -14
                    Case XlDataLabelPosition.xlLabelPositionInsideEnd : shift = 4
                    Case XlDataLabelPosition.xlLabelPositionInsideBase : shift = 80
                    Case Else : shift = 40
                End Select
                Return 20 + 12 * pioPoint.Index + shift
            End Get
        End Property

        Public Function Delete() As Object
            pioPoint.HasDataLabel = False
            Return True
        End Function
    End Class

    ''' <summary>The labels of a series' points: an answer they don't share is Null, as Excel answers.</summary>
    Public Class DataLabels
        Private ReadOnly pioPoints As List(Of Point)

        Friend Sub New(ByVal points As IEnumerable(Of Point))
            pioPoints = points.ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pioPoints.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As DataLabel
            Get
                Return pioPoints(CInt(Index) - 1).DataLabel
            End Get
        End Property

        Private Function Common(Of T)(ByVal read As Func(Of DataLabel, T)) As Object
            Dim labelled As List(Of Point) = pioPoints.Where(Function(p) p.HasDataLabel).ToList()
            If labelled.Count = 0 Then Throw New System.Runtime.InteropServices.COMException("The series has no data labels.")
            Dim first As T = read(labelled(0).DataLabel)
            If labelled.Any(Function(p) Not Object.Equals(read(p.DataLabel), first)) Then Return DBNull.Value
            Return first
        End Function

        Public Property Position As Object
            Get
                Return Common(Function(l) l.Position)
            End Get
            Set(ByVal v As Object)
                pioPoints.ForEach(Sub(p) p.DataLabel.Position = CType(CInt(v), XlDataLabelPosition))
            End Set
        End Property

        Public Property ShowCategoryName As Object
            Get
                Return Common(Function(l) l.ShowCategoryName)
            End Get
            Set(ByVal v As Object)
                pioPoints.ForEach(Sub(p) p.DataLabel.ShowCategoryName = CBool(v))
            End Set
        End Property

        Public Property NumberFormat As Object
            Get
                Return Common(Function(l) l.NumberFormat)
            End Get
            Set(ByVal v As Object)
                pioPoints.ForEach(Sub(p) p.DataLabel.NumberFormat = CStr(v))
            End Set
        End Property

        Public Function Delete() As Object
            pioPoints.ForEach(Sub(p) p.HasDataLabel = False)
            Return True
        End Function
    End Class

    Public Class FormatCondition
        Public Property Type As Object
        Public ReadOnly Property Font As New Font()
        Public ReadOnly Property Interior As New Interior()
    End Class

    ''' <summary>The conditional formats of a range's first cell; Add gives one to every cell of the range.</summary>
    Public Class FormatConditions
        Inherits Collection(Of FormatCondition)

        Private ReadOnly pioRange As Range

        Friend Sub New(ByVal range As Range)
            pioRange = range
            Items.AddRange(range.Conditions())
        End Sub

        ''' <summary>
        ''' Formula2 is ignored here, so the second bound of a "between" condition is lost. Excel
        ''' keeps Formula2 on the new condition.
        ''' </summary>
        Public Function Add(ByVal Type As XlFormatConditionType, Optional ByVal [Operator] As Object = Nothing, Optional ByVal Formula1 As Object = Nothing, Optional ByVal Formula2 As Object = Nothing) As FormatCondition
            Dim item As New FormatCondition With {.Type = Type, .Operator = [Operator], .Formula1 = Formula1}
            pioRange.AddCondition(item)
            Items.Add(item)
            Return item
        End Function
    End Class

    ''' <summary>A worksheet's scenarios (What-If analysis), or one of them.</summary>
    Public Class Scenarios
        Inherits Collection(Of Scenario)

        Private ReadOnly pioSheet As Worksheet

        Friend Sub New(ByVal sheet As Worksheet)
            pioSheet = sheet
        End Sub

        ''' <summary>A new scenario: its changing cells (a range or an address) and their values, in order.</summary>
        Public Function Add(ByVal Name As String, ByVal ChangingCells As Object, Optional ByVal Values As Object = Nothing, Optional ByVal Comment As Object = Nothing, Optional ByVal Locked As Object = Nothing, Optional ByVal Hidden As Object = Nothing) As Scenario
            If Items.Any(Function(s) String.Equals(s.Name, Name, StringComparison.OrdinalIgnoreCase)) Then Throw New System.Runtime.InteropServices.COMException("A scenario named '" & Name & "' already exists.")
            Dim item As New Scenario(pioSheet, Me) With {.Name = Name, .Comment = If(Comment Is Nothing OrElse TypeOf Comment Is System.Reflection.Missing, "", CStr(Comment))}
            item.ChangeScenario(ChangingCells, Values)
            Items.Add(item)
            Return item
        End Function
    End Class

    Public Class Scenario
        Private ReadOnly pioSheet As Worksheet
        Private ReadOnly pioParent As Scenarios
        Private pioCells As Range
        ''' <summary>The values of the changing cells, in order.</summary>
        Friend pioValues As Object() = {}

        Friend Sub New(ByVal sheet As Worksheet, ByVal parent As Scenarios)
            pioSheet = sheet
            pioParent = parent
        End Sub

        Public Property Name As String
        Public Property Comment As String

        Public ReadOnly Property ChangingCells As Range
            Get
                Return pioCells
            End Get
        End Property

        ''' <summary>The values of the changing cells (a 1-based array), or the one at that index.</summary>
        Public ReadOnly Property Values(Optional ByVal Index As Object = Nothing) As Object
            Get
                If Index IsNot Nothing AndAlso Not TypeOf Index Is System.Reflection.Missing Then Return pioValues(CInt(Index) - 1)
                Dim all As Array = Array.CreateInstance(GetType(Object), New Integer() {pioValues.Length}, New Integer() {1})
                For i As Integer = 0 To pioValues.Length - 1
                    all.SetValue(pioValues(i), i + 1)
                Next
                Return all
            End Get
        End Property

        ''' <summary>New changing cells and values: the cells' current values when no values are given.</summary>
        Public Function ChangeScenario(ByVal ChangingCells As Object, Optional ByVal Values As Object = Nothing) As Object
            pioCells = If(TypeOf ChangingCells Is Range, CType(ChangingCells, Range), pioSheet.Range(CStr(ChangingCells)))
            Dim cells As List(Of Range) = pioCells.CellsInUse().ToList()
            If Values Is Nothing OrElse TypeOf Values Is System.Reflection.Missing Then
                pioValues = cells.Select(Function(c) c.Value).ToArray()
            ElseIf TypeOf Values Is Array Then
                Dim given As New List(Of Object)
                For Each v As Object In CType(Values, Array)
                    given.Add(v)
                Next
                pioValues = given.ToArray()
            Else
                pioValues = {Values}
            End If
            If pioValues.Length <> cells.Count Then Throw New System.Runtime.InteropServices.COMException("The scenario has " & cells.Count & " changing cells and " & pioValues.Length & " values.")
            Return True
        End Function

        ''' <summary>Puts the scenario's values in its changing cells (a number typed as text is a number).</summary>
        Public Function Show() As Object
            Dim cells As List(Of Range) = pioCells.CellsInUse().ToList()
            For i As Integer = 0 To cells.Count - 1
                Dim number As Double
                Dim v As Object = pioValues(i)
                If TypeOf v Is String AndAlso Double.TryParse(CStr(v), Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, number) Then v = number
                cells(i).Value = v
            Next
            Return True
        End Function

        Public Sub Delete()
            pioParent.Remove(Me)
        End Sub
    End Class

    ''' <summary>A chart's groups of series drawn alike (one type, one axis).</summary>
    Public Class ChartGroups
        Inherits Collection(Of ChartGroup)

        Friend Sub New(ByVal groups As IEnumerable(Of ChartGroup))
            Items.AddRange(groups)
        End Sub
    End Class

    ''' <summary>A group of a chart's series: how far its bars overlap and the gap between their clusters (in % of a bar's width; 0 and 150 until set, the defaults of Excel's chart files).</summary>
    Public Class ChartGroup
        Public Property Overlap As Integer
        Public Property GapWidth As Integer = 150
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

    ''' <summary>A range's borders, each edge a Border; setting a format on them sets it on the four edges.</summary>
    Public Class Borders
        Private ReadOnly pioRange As Range

        Friend Sub New(ByVal range As Range)
            pioRange = range
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As Border
            Get
                Return New Border(pioRange, CType(CInt(Index), XlBordersIndex))
            End Get
        End Property

        Private ReadOnly Property Edges As Border()
            Get
                Return {Item(XlBordersIndex.xlEdgeLeft), Item(XlBordersIndex.xlEdgeTop), Item(XlBordersIndex.xlEdgeBottom), Item(XlBordersIndex.xlEdgeRight)}
            End Get
        End Property

        ''' <summary>
        ''' LineStyle, Weight and ColorIndex are write-only on this stub's Borders. Excel's Borders
        ''' can also read them, giving Null when the edges differ.
        ''' </summary>
        Public WriteOnly Property LineStyle As Object
            Set(ByVal v As Object)
                For Each edge As Border In Edges
                    edge.LineStyle = v
                Next
            End Set
        End Property

        Public WriteOnly Property Weight As Object
            Set(ByVal v As Object)
                For Each edge As Border In Edges
                    edge.Weight = v
                Next
            End Set
        End Property

        Public WriteOnly Property ColorIndex As Object
            Set(ByVal v As Object)
                For Each edge As Border In Edges
                    edge.ColorIndex = v
                Next
            End Set
        End Property
    End Class

    ''' <summary>A border: an edge of a range (kept by the cells along it), or a chart element's own.</summary>
    Public Class Border
        Inherits CellFormats

        Public Sub New()
            MyBase.New(Nothing, "Border.")
        End Sub

        Friend Sub New(ByVal range As Range, ByVal index As XlBordersIndex)
            MyBase.New(EdgeCells(range, index), "Borders." & CInt(index) & ".")
        End Sub

        ''' <summary>The cells along that edge of the range (all its cells for the inside and diagonal lines).</summary>
        Private Shared Function EdgeCells(ByVal range As Range, ByVal index As XlBordersIndex) As Range
            Select Case index
                Case XlBordersIndex.xlEdgeLeft : Return range.Resize(ColumnSize:=1)
                Case XlBordersIndex.xlEdgeRight : Return range.Offset(ColumnOffset:=range.LastColumn - range.Column).Resize(ColumnSize:=1)
                Case XlBordersIndex.xlEdgeTop : Return range.Resize(RowSize:=1)
                Case XlBordersIndex.xlEdgeBottom : Return range.Offset(RowOffset:=range.LastRow - range.Row).Resize(RowSize:=1)
                Case Else : Return range
            End Select
        End Function

        Public Property LineStyle As Object
            Get
                Return GetValue("LineStyle", XlLineStyle.xlLineStyleNone)
            End Get
            Set(ByVal v As Object)
                SetValue("LineStyle", v)
            End Set
        End Property

        Public Property Weight As Object
            Get
                Return GetValue("Weight", XlBorderWeight.xlThin)
            End Get
            Set(ByVal v As Object)
                SetValue("Weight", v)
            End Set
        End Property

        Public Property ColorIndex As Object
            Get
                Return GetValue("ColorIndex", XlColorIndex.xlColorIndexAutomatic)
            End Get
            Set(ByVal v As Object)
                SetValue("ColorIndex", v)
            End Set
        End Property

        Public Property Color As Object
            Get
                Return GetValue("Color", 0)
            End Get
            Set(ByVal v As Object)
                SetValue("Color", v)
            End Set
        End Property

        Public Property TintAndShade As Object
            Get
                Return GetValue("TintAndShade", 0)
            End Get
            Set(ByVal v As Object)
                SetValue("TintAndShade", v)
            End Set
        End Property
    End Class

    ''' <summary>A chart element's format: its fill.</summary>
    Public Class ChartFormat
        Public ReadOnly Property Fill As New FillFormat()
    End Class

    Public Class FillFormat
        Public ReadOnly Property ForeColor As New ColorFormat()
        Public Property Visible As Microsoft.Office.Core.MsoTriState = Microsoft.Office.Core.MsoTriState.msoTrue
    End Class

    Public Class ColorFormat
        Public Property RGB As Integer
    End Class

    Public Class ListObject
        Public Property Name As String
        ''' <summary>The table's sort: the fields it sorts on.</summary>
        Public ReadOnly Property Sort As New Sort()
        Public Property TableStyle As Object = New TableStyle With {.Name = "TableStyleMedium2"}
        Public Property ShowTotals As Boolean
        Public Property Range As Range
        ''' <summary>
        ''' Only the header row is dropped here, whatever ShowTotals says. Excel's DataBodyRange
        ''' also leaves out the totals row when ShowTotals is True.
        ''' </summary>
        Public ReadOnly Property DataBodyRange As Range
            Get
                Return If(Range Is Nothing, Nothing, Range.Offset(1, 0).Resize(CInt(Range.Rows.Count) - 1))
            End Get
        End Property
    End Class

    Public Class Sort
        Public ReadOnly Property SortFields As New SortFields()
    End Class

    Public Class SortFields
        Inherits Collection(Of SortField)

        ''' <summary>
        ''' Key, SortOn, Order, CustomOrder and DataOption are all ignored, and the returned
        ''' SortField keeps nothing. Excel records them on the field it adds.
        ''' </summary>
        Public Function Add(ByVal Key As Range, Optional ByVal SortOn As Object = Nothing, Optional ByVal Order As Object = Nothing, Optional ByVal CustomOrder As Object = Nothing, Optional ByVal DataOption As Object = Nothing) As SortField
            Dim item As New SortField()
            Items.Add(item)
            Return item
        End Function
    End Class

    Public Class SortField
    End Class

    Public Class ListObjects
        Inherits Collection(Of ListObject)

        ''' <summary>
        ''' SourceType, LinkSource, XlListObjectHasHeaders and Destination are ignored, and Source
        ''' is kept only when it is a Range. Excel uses them to place and shape the table.
        ''' </summary>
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

        ''' <summary>
        ''' Refresh fetches nothing and always returns True. Excel runs the query and writes its
        ''' results at Destination.
        ''' </summary>
        Public Function Refresh(Optional ByVal BackgroundQuery As Object = Nothing) As Boolean
            Return True
        End Function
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
        ''' <summary>The sparklines' colour (Excel's default dark blue).</summary>
        Public ReadOnly Property SeriesColor As New FormatColor With {.Color = 9592887}
        Public ReadOnly Property Points As New SparkPoints()
    End Class

    Public Class FormatColor
        Public Property Color As Object = 0
    End Class

    ''' <summary>The marked points of a sparkline group: the markers and the low point.</summary>
    Public Class SparkPoints
        Public ReadOnly Property Markers As New SparkColor()
        Public ReadOnly Property Lowpoint As New SparkColor()
    End Class

    Public Class SparkColor
        Public Property Visible As Boolean
        Public ReadOnly Property Color As New FormatColor()
    End Class

    Public Class SparklineGroups
        Inherits Collection(Of SparklineGroup)

        Public Function Add(ByVal Type As XlSparkType, ByVal SourceData As String) As SparklineGroup
            Dim item As New SparklineGroup With {.Type = Type, .SourceData = SourceData}
            Items.Add(item)
            Return item
        End Function
    End Class

    ''' <summary>A custom view: the active window's zoom, and each sheet's page orientation and centring (print settings) and hidden rows and columns (row and column settings), as they were when it was added.</summary>
    Public Class CustomView
        Public Property Name As String
        Public Property PrintSettings As Boolean = True
        Public Property RowColSettings As Boolean = True
        Private ReadOnly pioRestore As New List(Of Action)

        Friend Sub Capture(ByVal book As Workbook)
            Dim window As Window = book.Windows(1)
            Dim zoom As Object = window.Zoom
            pioRestore.Add(Sub() window.Zoom = zoom)
            For Each s As Worksheet In book.Worksheets
                Dim sheet As Worksheet = s
                If PrintSettings Then
                    Dim orientation As XlPageOrientation = sheet.PageSetup.Orientation
                    Dim centred As Object = sheet.PageSetup.CenterHorizontally
                    pioRestore.Add(Sub()
                                       sheet.PageSetup.Orientation = orientation
                                       sheet.PageSetup.CenterHorizontally = centred
                                   End Sub)
                End If
                If RowColSettings Then
                    Dim lines As New Dictionary(Of String, Object)(sheet.LineFormats)
                    pioRestore.Add(Sub()
                                       sheet.LineFormats.Clear()
                                       For Each pair As KeyValuePair(Of String, Object) In lines
                                           sheet.LineFormats(pair.Key) = pair.Value
                                       Next
                                   End Sub)
                End If
            Next
        End Sub

        ''' <summary>Puts back what the view holds.</summary>
        Public Sub Show()
            pioRestore.ForEach(Sub(restore) restore())
        End Sub
    End Class

    Public Class CustomViews
        Inherits Collection(Of CustomView)

        Private ReadOnly pioBook As Workbook

        Friend Sub New(ByVal book As Workbook)
            pioBook = book
        End Sub

        Public Function Add(ByVal ViewName As String, Optional ByVal PrintSettings As Object = Nothing, Optional ByVal RowColSettings As Object = Nothing) As CustomView
            Dim item As New CustomView With {.Name = ViewName}
            If PrintSettings IsNot Nothing AndAlso Not TypeOf PrintSettings Is System.Reflection.Missing Then item.PrintSettings = CBool(PrintSettings)
            If RowColSettings IsNot Nothing AndAlso Not TypeOf RowColSettings Is System.Reflection.Missing Then item.RowColSettings = CBool(RowColSettings)
            item.Capture(pioBook)
            Items.Add(item)
            Return item
        End Function
    End Class

    Public Class CustomProperty
        Public Property Name As String
        Public Property Value As Object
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

        Private ReadOnly pioGroup As New ChartGroup()

        ''' <summary>The chart's groups of series, or one of them: its series all take the chart's type on the primary axis, so it has one group once it has a series.</summary>
        Public Function ChartGroups(Optional ByVal Index As Object = Nothing) As Object
            Dim groups As New ChartGroups(If(pioSeries.Count > 0, {pioGroup}, New ChartGroup() {}))
            If Index Is Nothing OrElse TypeOf Index Is System.Reflection.Missing Then Return groups
            Return groups(Index)
        End Function

        ''' <summary>Gives the chart the type, style, title, legend and series of a chart template (a chart as the workbook's file keeps it).</summary>
        Public Sub ApplyChartTemplate(ByVal Filename As String)
            pioSeries.Clear()
            FromXml(XElement.Load(Filename))
        End Sub

        Friend Function ToXml() As XElement
            Dim x As New XElement("Chart", New XAttribute("ChartType", CInt(ChartType)), New XAttribute("ChartStyle", ChartStyle), New XAttribute("HasTitle", HasTitle), New XAttribute("Title", If(ChartTitle.Text, "")), New XAttribute("HasLegend", HasLegend))
            For Each item As Series In pioSeries
                x.Add(New XElement("Series", New XAttribute("Name", If(item.Name, "")), New XAttribute("Formula", If(item.Formula, ""))))
            Next
            Return x
        End Function

        Friend Sub FromXml(ByVal x As XElement)
            ChartType = CType(CInt(x.Attribute("ChartType").Value), XlChartType)
            If x.Attribute("ChartStyle") IsNot Nothing Then ChartStyle = CInt(x.Attribute("ChartStyle").Value)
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
            ' Any axis is made on first request here, including a secondary one on a chart with no
            ' secondary series. Excel raises an error for an axis the chart does not have.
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
        Private ReadOnly pioPoints As New List(Of Point)
        Public ReadOnly Property Border As New Border()
        Public ReadOnly Property Format As New ChartFormat()

        ''' <summary>The series' points, one per cell of the values that its formula names.</summary>
        Private Function PointList() As List(Of Point)
            Dim args As String() = If(Formula, "").Split(","c)
            Dim count As Integer = 0
            If args.Length >= 3 Then
                Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(args(2), "\$?([A-Z]+)\$?(\d+)(?::\$?([A-Z]+)\$?(\d+))?$")
                If m.Success Then
                    count = If(m.Groups(3).Success, (Math.Abs(CInt(m.Groups(4).Value) - CInt(m.Groups(2).Value)) + 1) * (Math.Abs(_Worksheet.ColumnNumber(m.Groups(3).Value) - _Worksheet.ColumnNumber(m.Groups(1).Value)) + 1), 1)
                End If
            End If
            While pioPoints.Count < count
                pioPoints.Add(New Point(If(args.Length >= 4, CInt(Val(args(3))), 1), pioPoints.Count + 1))
            End While
            If pioPoints.Count > count Then pioPoints.RemoveRange(count, pioPoints.Count - count)
            Return pioPoints
        End Function

        Public Function Points(Optional ByVal Index As Object = Nothing) As Object
            If Index Is Nothing OrElse TypeOf Index Is System.Reflection.Missing Then Return New Points(PointList())
            Return PointList()(CInt(Index) - 1)
        End Function

        ''' <summary>True when the series shows its labels (every point has its label); setting it labels or unlabels them all.</summary>
        Public Property HasDataLabels As Boolean
            Get
                Dim points As List(Of Point) = PointList()
                Return points.Count > 0 AndAlso points.All(Function(p) p.HasDataLabel)
            End Get
            Set(ByVal v As Boolean)
                PointList().ForEach(Sub(p) p.HasDataLabel = v)
            End Set
        End Property

        Public Function ApplyDataLabels(Optional ByVal Type As Object = Nothing, Optional ByVal LegendKey As Object = Nothing, Optional ByVal AutoText As Object = Nothing, Optional ByVal HasLeaderLines As Object = Nothing) As Object
            PointList().ForEach(Sub(p) p.ApplyDataLabels(Type))
            Return True
        End Function

        Public Function DataLabels(Optional ByVal Index As Object = Nothing) As Object
            Dim all As New DataLabels(PointList())
            If Index Is Nothing OrElse TypeOf Index Is System.Reflection.Missing Then Return all
            Return all(Index)
        End Function
    End Class

    Public Class SeriesCollection
        Inherits Collection(Of Series)

        Friend Sub Clear()
            Items.Clear()
        End Sub

        Public Function NewSeries() As Series
            Dim item As New Series With {.Name = "Série" & (Count + 1)}
            Items.Add(item)
            Return item
        End Function
    End Class

    Public Class Axis
        ''' <summary>
        ''' MajorUnit stays 1 unless set here. Excel computes the automatic major unit from the
        ''' axis's data.
        ''' </summary>
        Public Property MajorUnit As Double = 1
        Public Property MajorUnitIsAuto As Boolean = True
        Public Property TickLabelPosition As XlTickLabelPosition = XlTickLabelPosition.xlTickLabelPositionNextToAxis
        Public Property CategoryNames As Object
    End Class

End Namespace
