' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): the further members the parts
' reach, as plain state: a property keeps what is set (per arguments).
Namespace Global.Microsoft.Office.Interop.Excel

    Partial Public Class Axis
        Private ReadOnly pioState As New StandInState()
        ''' <summary>
        ''' Excel's Axis.TickLabels is read-only and always returns a TickLabels object. Here it can
        ''' be assigned, and it gives Nothing, the default passed to GetValue, so code that reaches
        ''' through it before a set meets Nothing.
        ''' </summary>
        Public Property TickLabels(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("TickLabels", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("TickLabels", value, a1, a2)
            End Set
        End Property
    End Class

    Partial Public Class Chart
        Private ReadOnly pioState As New StandInState()
        ''' <summary>
        ''' In Excel, HasAxis already follows the chart type, so a new column chart has both axes;
        ''' here it is Nothing until code sets it.
        ''' </summary>
        Public Property HasAxis(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("HasAxis", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("HasAxis", value, a1, a2)
            End Set
        End Property
        ''' <summary>
        ''' Excel's Chart.PageSetup is read-only and always gives a PageSetup object, and
        ''' PivotLayout gives one for a pivot chart. Here both hold only what was assigned, and
        ''' Nothing before that.
        ''' </summary>
        Public Property PageSetup(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("PageSetup", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("PageSetup", value, a1, a2)
            End Set
        End Property
        Public Property PivotLayout(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("PivotLayout", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("PivotLayout", value, a1, a2)
            End Set
        End Property
        ''' <summary>The shapes drawn on the chart (text boxes).</summary>
        Public ReadOnly Property Shapes As New Shapes()
    End Class

    Partial Public Class ChartObject
        Private ReadOnly pioState As New StandInState()
        ''' <summary>
        ''' Excel activates the embedded chart, but here nothing happens, the arguments are ignored
        ''' and Nothing is returned.
        ''' </summary>
        Public Function Activate(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Return Nothing
        End Function
    End Class

    Partial Public Class Filter
        Private ReadOnly pioState As New StandInState()
        ''' <summary>
        ''' Excel's Filter.Criteria1, Criteria2 and Operator are read-only and report the filter
        ''' that was applied. Here they only hold what was assigned to them and follow no filter.
        ''' </summary>
        Public Property Criteria1(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("Criteria1", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("Criteria1", value, a1, a2)
            End Set
        End Property
        Public Property Criteria2(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("Criteria2", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("Criteria2", value, a1, a2)
            End Set
        End Property
        Public Property [Operator](Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("Operator", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("Operator", value, a1, a2)
            End Set
        End Property
    End Class

    Partial Public Class FormatCondition
        Private ReadOnly pioState As New StandInState()
        ''' <summary>
        ''' Excel's FormatCondition.Borders returns a Borders collection, but here it is Nothing
        ''' until a value is assigned.
        ''' </summary>
        Public Property Borders(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("Borders", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("Borders", value, a1, a2)
            End Set
        End Property
        Public Property Formula1(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("Formula1", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("Formula1", value, a1, a2)
            End Set
        End Property
        Public Property [Operator](Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("Operator", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("Operator", value, a1, a2)
            End Set
        End Property
    End Class

    Partial Public Class Hyperlink
        Private ReadOnly pioState As New StandInState()
        Public Property ScreenTip(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("ScreenTip", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("ScreenTip", value, a1, a2)
            End Set
        End Property
    End Class

    Partial Public Class ListObject
        Private ReadOnly pioState As New StandInState()
        ''' <summary>
        ''' A new Excel table shows its headers and row stripes, with ShowHeaders and
        ''' ShowTableStyleRowStripes True. Here these properties, like the others, give Nothing
        ''' until set and change nothing in any table.
        ''' </summary>
        Public Property AutoFilter(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("AutoFilter", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("AutoFilter", value, a1, a2)
            End Set
        End Property
        Public Property ShowHeaders(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("ShowHeaders", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("ShowHeaders", value, a1, a2)
            End Set
        End Property
        Public Property ShowTableStyleColumnStripes(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("ShowTableStyleColumnStripes", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("ShowTableStyleColumnStripes", value, a1, a2)
            End Set
        End Property
        Public Property ShowTableStyleFirstColumn(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("ShowTableStyleFirstColumn", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("ShowTableStyleFirstColumn", value, a1, a2)
            End Set
        End Property
        Public Property ShowTableStyleLastColumn(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("ShowTableStyleLastColumn", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("ShowTableStyleLastColumn", value, a1, a2)
            End Set
        End Property
        Public Property ShowTableStyleRowStripes(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("ShowTableStyleRowStripes", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("ShowTableStyleRowStripes", value, a1, a2)
            End Set
        End Property
    End Class

    Partial Public Class ModelTable
        Private ReadOnly pioState As New StandInState()
        Public Property SourceWorkbookConnection(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("SourceWorkbookConnection", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("SourceWorkbookConnection", value, a1, a2)
            End Set
        End Property
    End Class

    Partial Public Class PageSetup
        Private ReadOnly pioState As New StandInState()
        ''' <summary>
        ''' Excel's PageSetup starts with False for its switches and with empty text for headers,
        ''' footers and print titles. Here each property gives Nothing until it is set.
        ''' </summary>
        Public Property CenterHorizontally(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("CenterHorizontally", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("CenterHorizontally", value, a1, a2)
            End Set
        End Property
        Public Property DifferentFirstPageHeaderFooter(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("DifferentFirstPageHeaderFooter", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("DifferentFirstPageHeaderFooter", value, a1, a2)
            End Set
        End Property
        Public Property LeftFooter(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("LeftFooter", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("LeftFooter", value, a1, a2)
            End Set
        End Property
        Public Property OddAndEvenPagesHeaderFooter(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("OddAndEvenPagesHeaderFooter", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("OddAndEvenPagesHeaderFooter", value, a1, a2)
            End Set
        End Property
        Public Property PrintTitleColumns(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("PrintTitleColumns", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("PrintTitleColumns", value, a1, a2)
            End Set
        End Property
        Public Property RightHeader(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("RightHeader", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("RightHeader", value, a1, a2)
            End Set
        End Property
    End Class

    Partial Public Class PivotField
        Private ReadOnly pioState As New StandInState()
        Public Property SourceName(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("SourceName", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("SourceName", value, a1, a2)
            End Set
        End Property
    End Class

    Partial Public Class PivotTable
        Private ReadOnly pioState As New StandInState()
        ''' <summary>
        ''' In Excel, ColumnFields, DataFields and RowFields are read-only and give the pivot
        ''' table's field collections. Here they, like SourceData and Slicers, only return what was
        ''' assigned, and Nothing before that.
        ''' </summary>
        Public Property ColumnFields(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("ColumnFields", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("ColumnFields", value, a1, a2)
            End Set
        End Property
        Public Property DataFields(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("DataFields", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("DataFields", value, a1, a2)
            End Set
        End Property
        Public Property LayoutRowDefault(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("LayoutRowDefault", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("LayoutRowDefault", value, a1, a2)
            End Set
        End Property
        Public Property RowFields(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("RowFields", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("RowFields", value, a1, a2)
            End Set
        End Property
        Public Property Slicers(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("Slicers", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("Slicers", value, a1, a2)
            End Set
        End Property
        Public Property SourceData(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("SourceData", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("SourceData", value, a1, a2)
            End Set
        End Property
    End Class

    Partial Public Class QueryTable
        Private ReadOnly pioState As New StandInState()
        ''' <summary>
        ''' Excel's QueryTable starts with defaults such as AdjustColumnWidth and FieldNames True
        ''' and RefreshPeriod 0. Here all these properties start as Nothing, and setting them only
        ''' stores the value.
        ''' </summary>
        Public Property AdjustColumnWidth(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("AdjustColumnWidth", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("AdjustColumnWidth", value, a1, a2)
            End Set
        End Property
        Public Property FieldNames(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("FieldNames", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("FieldNames", value, a1, a2)
            End Set
        End Property
        Public Property FillAdjacentFormulas(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("FillAdjacentFormulas", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("FillAdjacentFormulas", value, a1, a2)
            End Set
        End Property
        Public Property PreserveFormatting(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("PreserveFormatting", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("PreserveFormatting", value, a1, a2)
            End Set
        End Property
        Public Property RefreshOnFileOpen(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("RefreshOnFileOpen", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("RefreshOnFileOpen", value, a1, a2)
            End Set
        End Property
        Public Property RefreshPeriod(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("RefreshPeriod", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("RefreshPeriod", value, a1, a2)
            End Set
        End Property
        Public Property RefreshStyle(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("RefreshStyle", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("RefreshStyle", value, a1, a2)
            End Set
        End Property
        Public Property RowNumbers(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("RowNumbers", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("RowNumbers", value, a1, a2)
            End Set
        End Property
        Public Property SaveData(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("SaveData", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("SaveData", value, a1, a2)
            End Set
        End Property
        Public Property SavePassword(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("SavePassword", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("SavePassword", value, a1, a2)
            End Set
        End Property
        Public Property TextFileColumnDataTypes(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("TextFileColumnDataTypes", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("TextFileColumnDataTypes", value, a1, a2)
            End Set
        End Property
        Public Property TextFileCommaDelimiter(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("TextFileCommaDelimiter", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("TextFileCommaDelimiter", value, a1, a2)
            End Set
        End Property
        Public Property TextFileConsecutiveDelimiter(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("TextFileConsecutiveDelimiter", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("TextFileConsecutiveDelimiter", value, a1, a2)
            End Set
        End Property
        Public Property TextFileDecimalSeparator(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("TextFileDecimalSeparator", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("TextFileDecimalSeparator", value, a1, a2)
            End Set
        End Property
        Public Property TextFileParseType(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("TextFileParseType", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("TextFileParseType", value, a1, a2)
            End Set
        End Property
        Public Property TextFilePlatform(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("TextFilePlatform", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("TextFilePlatform", value, a1, a2)
            End Set
        End Property
        Public Property TextFilePromptOnRefresh(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("TextFilePromptOnRefresh", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("TextFilePromptOnRefresh", value, a1, a2)
            End Set
        End Property
        Public Property TextFileSemicolonDelimiter(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("TextFileSemicolonDelimiter", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("TextFileSemicolonDelimiter", value, a1, a2)
            End Set
        End Property
        Public Property TextFileSpaceDelimiter(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("TextFileSpaceDelimiter", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("TextFileSpaceDelimiter", value, a1, a2)
            End Set
        End Property
        Public Property TextFileStartRow(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("TextFileStartRow", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("TextFileStartRow", value, a1, a2)
            End Set
        End Property
        Public Property TextFileTabDelimiter(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("TextFileTabDelimiter", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("TextFileTabDelimiter", value, a1, a2)
            End Set
        End Property
        Public Property TextFileTextQualifier(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("TextFileTextQualifier", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("TextFileTextQualifier", value, a1, a2)
            End Set
        End Property
        Public Property TextFileTrailingMinusNumbers(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("TextFileTrailingMinusNumbers", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("TextFileTrailingMinusNumbers", value, a1, a2)
            End Set
        End Property
    End Class

    Partial Public Class Range
        Private ReadOnly pioState As New StandInState()
        ''' <summary>Rows and columns are at outline level 1 until they are grouped.</summary>
        Public Property Validation(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("Validation", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("Validation", value, a1, a2)
            End Set
        End Property
    End Class

    Partial Public Class Series
        Private ReadOnly pioState As New StandInState()
        ''' <summary>
        ''' Excel selects the series on its chart, while this stub ignores its arguments and only
        ''' returns Nothing.
        ''' </summary>
        Public Function [Select](Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Return Nothing
        End Function
    End Class

    Partial Public Class Shape
        Private ReadOnly pioState As New StandInState()
        Public Property AutoShapeType(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("AutoShapeType", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("AutoShapeType", value, a1, a2)
            End Set
        End Property
        ''' <summary>
        ''' In Excel, TopLeftCell and BottomRightCell are read-only and follow the shape's position.
        ''' Here they hold whatever was assigned and don't move with the shape.
        ''' </summary>
        Public Property BottomRightCell(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("BottomRightCell", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("BottomRightCell", value, a1, a2)
            End Set
        End Property
        ''' <summary>
        ''' Excel gives ControlFormat as an object for a form control, and ThreeD and SoftEdge as
        ''' format objects; here each is Nothing until it is set.
        ''' </summary>
        Public Property ControlFormat(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("ControlFormat", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("ControlFormat", value, a1, a2)
            End Set
        End Property
        Public Property FormControlType(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("FormControlType", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("FormControlType", value, a1, a2)
            End Set
        End Property
        Public Property Locked(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("Locked", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("Locked", value, a1, a2)
            End Set
        End Property
        Public Property SoftEdge(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("SoftEdge", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("SoftEdge", value, a1, a2)
            End Set
        End Property
        Public Property TextEffect(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("TextEffect", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("TextEffect", value, a1, a2)
            End Set
        End Property
        Public ReadOnly Property TextFrame2 As New Microsoft.Office.Core.TextFrame2()
        Public Property ThreeD(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("ThreeD", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("ThreeD", value, a1, a2)
            End Set
        End Property
        Public Property TopLeftCell(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("TopLeftCell", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("TopLeftCell", value, a1, a2)
            End Set
        End Property
    End Class

    Partial Public Class Slicer
        Private ReadOnly pioState As New StandInState()
        Public Property SlicerCache(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("SlicerCache", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("SlicerCache", value, a1, a2)
            End Set
        End Property
    End Class

    Partial Public Class SlicerItem
        Private ReadOnly pioState As New StandInState()
        Public Property [Name](Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("Name", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("Name", value, a1, a2)
            End Set
        End Property
        Public Property Selected(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("Selected", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("Selected", value, a1, a2)
            End Set
        End Property
    End Class

    Partial Public Class SpellingOptions
        Private ReadOnly pioState As New StandInState()
        Public Property DictLang(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("DictLang", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("DictLang", value, a1, a2)
            End Set
        End Property
    End Class

    Partial Public Class TextBox
        Private ReadOnly pioState As New StandInState()
        Public Property [Name](Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("Name", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("Name", value, a1, a2)
            End Set
        End Property
    End Class

    Partial Public Class Validation
        Private ReadOnly pioState As New StandInState()
        ''' <summary>
        ''' In Excel, Type is read-only and set through Validation.Add together with Formula1, and
        ''' ShowError starts True. Here all four properties just store what was assigned and check
        ''' no entry.
        ''' </summary>
        Public Property ErrorMessage(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("ErrorMessage", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("ErrorMessage", value, a1, a2)
            End Set
        End Property
        Public Property Formula1(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("Formula1", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("Formula1", value, a1, a2)
            End Set
        End Property
        Public Property ShowError(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("ShowError", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("ShowError", value, a1, a2)
            End Set
        End Property
        Public Property [Type](Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("Type", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("Type", value, a1, a2)
            End Set
        End Property
    End Class

    Partial Public Class Workbook
        Private ReadOnly pioState As New StandInState()
        ''' <summary>
        ''' Excel's Workbook.Final starts False, and Signatures and Model return objects; here each
        ''' starts as Nothing.
        ''' </summary>
        Public Property Final(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("Final", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("Final", value, a1, a2)
            End Set
        End Property
        ''' <summary>
        ''' Excel sets how tracked changes are highlighted, but here the call ignores its arguments,
        ''' does nothing and returns Nothing.
        ''' </summary>
        Public Function HighlightChangesOptions(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Return Nothing
        End Function
        Public Property ListChangesOnNewSheet(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("ListChangesOnNewSheet", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("ListChangesOnNewSheet", value, a1, a2)
            End Set
        End Property
        Public Property Model(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("Model", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("Model", value, a1, a2)
            End Set
        End Property
        Public Property Signatures(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("Signatures", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("Signatures", value, a1, a2)
            End Set
        End Property
    End Class

    Partial Public Class Worksheet
        Private ReadOnly pioState As New StandInState()
        ''' <summary>
        ''' In Excel, FilterMode is False on a sheet with no filtered rows, and HPageBreaks and
        ''' VPageBreaks are collections. Here they are Nothing until set, and FilterMode follows no
        ''' filter.
        ''' </summary>
        Public Property AutoFilter(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("AutoFilter", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("AutoFilter", value, a1, a2)
            End Set
        End Property
        Public Property ConsolidationFunction(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("ConsolidationFunction", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("ConsolidationFunction", value, a1, a2)
            End Set
        End Property
        Public Property ConsolidationOptions(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("ConsolidationOptions", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("ConsolidationOptions", value, a1, a2)
            End Set
        End Property
        Public Property ConsolidationSources(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("ConsolidationSources", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("ConsolidationSources", value, a1, a2)
            End Set
        End Property
        Public Property FilterMode(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("FilterMode", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("FilterMode", value, a1, a2)
            End Set
        End Property
        Public Property HPageBreaks(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("HPageBreaks", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("HPageBreaks", value, a1, a2)
            End Set
        End Property
        Public Property VPageBreaks(Optional a1 As Object = Nothing, Optional a2 As Object = Nothing) As Object
            Get
                Return pioState.GetValue("VPageBreaks", Nothing, a1, a2)
            End Get
            Set(ByVal value As Object)
                pioState.SetValue("VPageBreaks", value, a1, a2)
            End Set
        End Property
    End Class

End Namespace
