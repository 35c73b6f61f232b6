' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): the enumerations the parts
' use, with Excel's own values.
Namespace Global.Microsoft.Office.Interop.Excel

    Public Enum Constants
        xlNone = -4142
        xlComments = -4144
        xlAutomatic = -4105
        xlColorIndexNone = -4142
        xlHorizontal = -4128
    End Enum

    Public Enum XlFormatConditionType
        xlCellValue = 1
        xlExpression = 2
    End Enum

    Public Enum XlFormatConditionOperator
        xlBetween = 1
        xlNotBetween = 2
        xlEqual = 3
        xlNotEqual = 4
        xlGreater = 5
        xlLess = 6
        xlGreaterEqual = 7
        xlLessEqual = 8
    End Enum

    Public Enum XlDataLabelsType
        xlDataLabelsShowNone = -4142
        xlDataLabelsShowValue = 2
        xlDataLabelsShowPercent = 3
        xlDataLabelsShowLabel = 4
        xlDataLabelsShowLabelAndPercent = 5
        xlDataLabelsShowBubbleSizes = 6
    End Enum

    Public Enum XlAutoFilterOperator
        xlAnd = 1
        xlOr = 2
        xlTop10Items = 3
        xlBottom10Items = 4
        xlTop10Percent = 5
        xlBottom10Percent = 6
        xlFilterValues = 7
    End Enum

    Public Enum XlAxisGroup
        xlPrimary = 1
        xlSecondary = 2
    End Enum

    Public Enum XlAxisType
        xlCategory = 1
        xlValue = 2
        xlSeriesAxis = 3
    End Enum

    Public Enum XlBorderWeight
        xlHairline = 1
        xlThin = 2
        xlMedium = -4138
        xlThick = 4
    End Enum

    Public Enum XlBordersIndex
        xlDiagonalDown = 5
        xlDiagonalUp = 6
        xlEdgeLeft = 7
        xlEdgeTop = 8
        xlEdgeBottom = 9
        xlEdgeRight = 10
        xlInsideVertical = 11
        xlInsideHorizontal = 12
    End Enum

    Public Enum XlCellInsertionMode
        xlOverwriteCells = 0
        xlInsertDeleteCells = 1
        xlInsertEntireRows = 2
    End Enum

    ''' <summary>
    ''' Only seven of Excel's chart types are named here; values of Excel's other chart types, such
    ''' as its 3-D and stock charts, have no member in this stub.
    ''' </summary>
    Public Enum XlChartType
        xlColumnClustered = 51
        xlColumnStacked = 52
        xlBarClustered = 57
        xlLine = 4
        xlPie = 5
        xlXYScatter = -4169
        xlArea = 1
    End Enum

    Public Enum XlColorIndex
        xlColorIndexAutomatic = -4105
        xlColorIndexNone = -4142
    End Enum

    Public Enum XlCommentDisplayMode
        xlCommentIndicatorOnly = -1
        xlNoIndicator = 0
        xlCommentAndIndicator = 1
    End Enum

    Public Enum XlConsolidationFunction
        xlAverage = -4106
        xlCount = -4112
        xlMax = -4136
        xlMin = -4139
        xlSum = -4157
    End Enum

    Public Enum XlDVType
        xlValidateInputOnly = 0
        xlValidateWholeNumber = 1
        xlValidateDecimal = 2
        xlValidateList = 3
        xlValidateDate = 4
        xlValidateTime = 5
        xlValidateTextLength = 6
        xlValidateCustom = 7
    End Enum

    Public Enum XlDataLabelPosition
        xlLabelPositionCenter = -4108
        xlLabelPositionAbove = 0
        xlLabelPositionBelow = 1
        xlLabelPositionOutsideEnd = 2
        xlLabelPositionInsideEnd = 3
        xlLabelPositionInsideBase = 4
        xlLabelPositionBestFit = 5
    End Enum

    Public Enum XlDirection
        xlDown = -4121
        xlToLeft = -4159
        xlToRight = -4161
        xlUp = -4162
    End Enum

    ''' <summary>
    ''' Only a few of Excel's save formats are named here, so a value for any other format Excel
    ''' accepts has no member in this stub.
    ''' </summary>
    Public Enum XlFileFormat
        xlCSV = 6
        xlWorkbookNormal = -4143
        xlOpenXMLWorkbook = 51
        xlOpenXMLWorkbookMacroEnabled = 52
        xlOpenXMLTemplate = 54
        xlExcel8 = 56
        xlWorkbookDefault = 51
    End Enum

    Public Enum XlFindLookIn
        xlFormulas = -4123
        xlComments = -4144
        xlValues = -4163
    End Enum

    Public Enum XlFormControl
        xlButtonControl = 0
        xlCheckBox = 1
        xlDropDown = 2
        xlEditBox = 3
        xlGroupBox = 4
        xlLabel = 5
        xlListBox = 6
        xlOptionButton = 7
        xlScrollBar = 8
        xlSpinner = 9
    End Enum

    Public Enum XlHAlign
        xlHAlignCenter = -4108
        xlHAlignGeneral = 1
        xlHAlignLeft = -4131
        xlHAlignRight = -4152
    End Enum

    Public Enum XlHighlightChangesTime
        xlSinceMyLastSave = 1
        xlAllChanges = 2
        xlNotYetReviewed = 3
    End Enum

    Public Enum XlLayoutRowType
        xlCompactRow = 0
        xlTabularRow = 1
        xlOutlineRow = 2
    End Enum

    Public Enum XlLegendPosition
        xlLegendPositionBottom = -4107
        xlLegendPositionCorner = 2
        xlLegendPositionCustom = -4161
        xlLegendPositionLeft = -4131
        xlLegendPositionRight = -4152
        xlLegendPositionTop = -4160
    End Enum

    Public Enum XlLineStyle
        xlContinuous = 1
        xlDash = -4115
        xlDouble = -4119
        xlLineStyleNone = -4142
    End Enum

    Public Enum XlLookAt
        xlWhole = 1
        xlPart = 2
    End Enum

    Public Enum XlOrientation
        xlDownward = -4170
        xlHorizontal = -4128
        xlUpward = -4171
        xlVertical = -4166
    End Enum

    Public Enum XlPageBreak
        xlPageBreakAutomatic = -4105
        xlPageBreakManual = -4135
        xlPageBreakNone = -4142
    End Enum

    Public Enum XlPageOrientation
        xlPortrait = 1
        xlLandscape = 2
    End Enum

    Public Enum XlPattern
        xlPatternAutomatic = -4105
        xlPatternNone = -4142
        xlPatternSolid = 1
    End Enum

    Public Enum XlReferenceStyle
        xlA1 = 1
        xlR1C1 = -4150
    End Enum

    Public Enum XlSearchDirection
        xlNext = 1
        xlPrevious = 2
    End Enum

    Public Enum XlSearchOrder
        xlByRows = 1
        xlByColumns = 2
    End Enum

    Public Enum XlSheetVisibility
        xlSheetVisible = -1
        xlSheetHidden = 0
        xlSheetVeryHidden = 2
    End Enum

    Public Enum XlSparkType
        xlSparkLine = 1
        xlSparkColumn = 2
        xlSparkColumnStacked100 = 3
    End Enum

    Public Enum XlSummaryRow
        xlSummaryAbove = 0
        xlSummaryBelow = 1
    End Enum

    Public Enum XlTextParsingType
        xlDelimited = 1
        xlFixedWidth = 2
    End Enum

    Public Enum XlTextQualifier
        xlTextQualifierDoubleQuote = 1
        xlTextQualifierSingleQuote = 2
        xlTextQualifierNone = -4142
    End Enum

    Public Enum XlTickLabelPosition
        xlTickLabelPositionHigh = -4127
        xlTickLabelPositionLow = -4134
        xlTickLabelPositionNextToAxis = 4
        xlTickLabelPositionNone = -4142
    End Enum

    Public Enum XlUnderlineStyle
        xlUnderlineStyleNone = -4142
        xlUnderlineStyleSingle = 2
        xlUnderlineStyleDouble = -4119
    End Enum

    Public Enum XlVAlign
        xlVAlignBottom = -4107
        xlVAlignCenter = -4108
        xlVAlignTop = -4160
    End Enum

    Public Enum XlWindowState
        xlMaximized = -4137
        xlMinimized = -4140
        xlNormal = -4143
    End Enum

    Public Enum XlWindowView
        xlNormalView = 1
        xlPageBreakPreview = 2
        xlPageLayoutView = 3
    End Enum

End Namespace
