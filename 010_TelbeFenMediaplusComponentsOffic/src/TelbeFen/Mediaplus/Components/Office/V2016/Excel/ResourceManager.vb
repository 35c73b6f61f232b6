Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Resources

Namespace Global.TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
    ''' <summary>
    ''' Only shared members, with a private constructor, so the class is never instantiated or
    ''' inherited.
    ''' </summary>
    Public NotInheritable Class ResourceManager

        ''' <summary>
        ''' Nothing here splits this resource, so if it ever held ";"-separated translations,
        ''' callers would receive the whole joined string with every language in it.
        ''' </summary>
        Public Shared Function GetFormulaBddClass() As String
            ' Returned whole, without splitting, so this value is the same for every language.
            Return CommonResources.API_FORMULA_BDD_CLASS
        End Function

        ''' <summary>
        ''' Every posLangue getter below hands its resource text and posLangue to GetLocalResource,
        ''' so posLangue must be zero or more and below the entry count of that resource; a negative
        ''' value also throws IndexOutOfRangeException.
        ''' </summary>
        Public Shared Function GetExcelHelp(ByVal posLangue As Integer) As String
            ' If EXCEL_HELP held "x;y", posLangue 0 returns "x", 1 returns "y", and 2 throws.
            Return GetLocalResource(CommonResources.EXCEL_HELP, posLangue)
        End Function

        ''' <summary>
        ''' Entries come back exactly as stored, with no trimming, so "a; b" gives " b" with a
        ''' leading space at posLangue 1, and that space stays in the folder text.
        ''' </summary>
        Public Shared Function GetOfficeTemplatesFolder(ByVal posLangue As Integer) As String
            Return GetLocalResource(CommonResources.OFFICE_TEMPLATES_FOLDER, posLangue)
        End Function

        ''' <summary>
        ''' A resource with no ";" splits into a one-entry array, so only posLangue 0 works for it
        ''' and any higher index throws.
        ''' </summary>
        Public Shared Function GetVBModuleName(ByVal posLangue As Integer) As String
            Return GetLocalResource(CommonResources.OFFICE_VBMODULE_NAME, posLangue)
        End Function

        ''' <summary>
        ''' Split keeps empty entries, so a resource such as "a;;c" returns an empty string at
        ''' posLangue 1 rather than raising an error.
        ''' </summary>
        Public Shared Function GetStatusBarName(ByVal posLangue As Integer) As String
            Return GetLocalResource(CommonResources.OFFICE_STATUSBAR_NAME, posLangue)
        End Function

        ''' <summary>
        ''' Nothing is cached: the resource is split again on every call, and each call builds a new
        ''' array.
        ''' </summary>
        Public Shared Function GetToolStopRecordName(ByVal posLangue As Integer) As String
            Return GetLocalResource(CommonResources.OFFICE_TOOL_STOPRECORD_NAME, posLangue)
        End Function

        ''' <summary>
        ''' A resource ending in ";" has a trailing empty entry, so "a;b;" returns an empty string
        ''' at posLangue 2 instead of throwing.
        ''' </summary>
        Public Shared Function GetOfficeThemeName(ByVal posLangue As Integer) As String
            Return GetLocalResource(CommonResources.OFFICE_THEME_NAME, posLangue)
        End Function

        ''' <summary>
        ''' Shared, so one value is seen by every caller in the process and the last assignment
        ''' wins.
        ''' </summary>
        Public Shared Property processId As Integer

        ''' <summary>
        ''' The result depends only on the stored resource and posLangue; none of the getters in
        ''' this class read the shared processId.
        ''' </summary>
        Public Shared Function GetDialogEvaluateTitle(ByVal posLangue As Integer) As String
            Return GetLocalResource(CommonResources.DIALOG_EVALUATE_TITLE, posLangue)
        End Function

        ''' <summary>
        ''' Returns display text, not a Boolean, so a caller comparing cell text against it must
        ''' pass the same posLangue that produced that text.
        ''' </summary>
        Public Shared Function GetBooleanFalse(ByVal posLangue As Integer) As String
            Return GetLocalResource(CommonResources.BOOLEAN_FALSE, posLangue)
        End Function

#Region "Libellés d'évènements"
        ''' <summary>
        ''' All lookups use the same posLangue index, so every resource must list its languages in
        ''' the same order.
        ''' </summary>
        Public Shared Function GetAbsFunction(ByVal posLangue As Integer) As String
            Return GetLocalResource(CommonResources.FUNCTION_ABS, posLangue)
        End Function


        ''' <summary>
        ''' Mixing posLangue values between getters when building one formula would combine names
        ''' from different languages in the same expression.
        ''' </summary>
        Public Shared Function GetAndFunction(posLangue As Integer) As String
            Return GetLocalResource(CommonResources.FUNCTION_AND, posLangue)
        End Function

        Public Shared Function GetArrayFunction(posLangue As Integer) As String
            Return GetLocalResource(CommonResources.FUNCTION_ARRAY, posLangue)
        End Function

        Public Shared Function GetAverageFunction(posLangue As Integer) As String
            Return GetLocalResource(CommonResources.FUNCTION_AVERAGE, posLangue)
        End Function

        Public Shared Function GetCountifFunction(posLangue As Integer) As String
            Return GetLocalResource(CommonResources.FUNCTION_COUNTIF, posLangue)
        End Function

        Public Shared Function GetDCountFunction(posLangue As Integer) As String
            Return GetLocalResource(CommonResources.FUNCTION_DCOUNT, posLangue)
        End Function

        Public Shared Function GetIfFunction(posLangue As Integer) As String
            Return GetLocalResource(CommonResources.FUNCTION_IF, posLangue)
        End Function

        Public Shared Function GetMinFunction(posLangue As Integer) As String
            Return GetLocalResource(CommonResources.FUNCTION_MIN, posLangue)
        End Function

        Public Shared Function GetNowFunction(posLangue As Integer) As String
            Return GetLocalResource(CommonResources.FUNCTION_NOW, posLangue)
        End Function

        Public Shared Function GetOrFunction(posLangue As Integer) As String
            Return GetLocalResource(CommonResources.FUNCTION_OR, posLangue)
        End Function

        Public Shared Function GetPmtFunction(posLangue As Integer) As String
            Return GetLocalResource(CommonResources.FUNCTION_PMT, posLangue)
        End Function

        ''' <summary>
        ''' The name is returned alone, exactly as the resource stores it for that position, with no
        ''' further processing.
        ''' </summary>
        Public Shared Function GetSubtotalFunction(posLangue As Integer) As String
            Return GetLocalResource(CommonResources.FUNCTION_SUBTOTAL, posLangue)
        End Function

        Public Shared Function GetSumFunction(posLangue As Integer) As String
            Return GetLocalResource(CommonResources.FUNCTION_SUM, posLangue)
        End Function

        Public Shared Function GetSumifFunction(posLangue As Integer) As String
            Return GetLocalResource(CommonResources.FUNCTION_SUMIF, posLangue)
        End Function

        Public Shared Function GetTodayFunction(posLangue As Integer) As String
            Return GetLocalResource(CommonResources.FUNCTION_TODAY, posLangue)
        End Function

        Public Shared Function GetVLookupFunction(posLangue As Integer) As String
            Return GetLocalResource(CommonResources.FUNCTION_VLOOKUP, posLangue)
        End Function

        ''' <summary>
        ''' Grouped with the function names and read through the same helper, so it follows the same
        ''' ";" layout and index rules.
        ''' </summary>
        Public Shared Function GetRefError(posLangue As Integer) As String
            Return GetLocalResource(CommonResources.ERROR_REF, posLangue)
        End Function
#End Region

#Region "Libellés issus de fichiers XML"
        ''' <summary>
        ''' Read through the same split as every other text, so each entry of this resource is
        ''' delimited by ";" like the rest.
        ''' </summary>
        Public Shared Function GetCellCustomFormatSTA(posLangue As Integer) As String
            Return GetLocalResource(CommonResources.WORKBOOK_CELL_CUSTOM_FORMAT_STA, posLangue)
        End Function

        Public Shared Function GetCellNumberFormatGeneral(posLangue As Integer) As String
            Return GetLocalResource(CommonResources.WORKBOOK_CELL_NUMBER_FORMAT_GENERAL, posLangue)
        End Function

        Public Shared Function GetCellNumberFormatStandard(posLangue As Integer) As String
            Return GetLocalResource(CommonResources.WORKBOOK_CELL_NUMBER_FORMAT_STANDARD, posLangue)
        End Function

        Public Shared Function GetCriteria(posLangue As Integer) As String
            Return GetLocalResource(CommonResources.WORKBOOK_CRITERIA, posLangue)
        End Function
        ''' <summary>
        ''' The returned text is used as stored; no counter or suffix is added here to make the name
        ''' unique.
        ''' </summary>
        Public Shared Function GetNewWorkbookName(posLangue As Integer) As String
            Return GetLocalResource(CommonResources.WORKBOOK_NEW_WORKBOOK_NAME, posLangue)
        End Function

        Public Shared Function GetPivotTableSourceRange(ByVal posLangue As Integer) As String
            Return GetLocalResource(CommonResources.WORKBOOK_PIVOT_TABLE_SOURCE, posLangue)
        End Function

        Public Shared Function GetWorkbookSlicer(ByVal posLangue As Integer) As String
            Return GetLocalResource(CommonResources.WORKBOOK_SLICER, posLangue)
        End Function

        Public Shared Function GetWorksheetHistory(ByVal posLangue As Integer) As String
            Return GetLocalResource(CommonResources.WORKBOOK_SHEET_HISTORY_NAME, posLangue)
        End Function
#End Region

#Region "Libellés QAT"
        ''' <summary>
        ''' The QAT texts are indexed by the same posLangue as the function names and workbook texts
        ''' above.
        ''' </summary>
        Public Shared Function GetQatCantUndo(ByVal posLangue As Integer) As String
            Return GetLocalResource(CommonResources.QAT_CANT_UNDO, posLangue)
        End Function

        Public Shared Function GetQatLastAction(ByVal posLangue As Integer) As String
            Return GetLocalResource(CommonResources.QAT_LAST_ACTION, posLangue)
        End Function

        ''' <summary>
        ''' If the resource holds fewer entries than the other QAT texts, this lookup throws for the
        ''' higher indexes while the others still succeed.
        ''' </summary>
        Public Shared Function GetQatName(ByVal posLangue As Integer) As String
            Return GetLocalResource(CommonResources.QAT_NAME, posLangue)
        End Function

        Public Shared Function GetQatUndo(ByVal posLangue As Integer) As String
            Return GetLocalResource(CommonResources.QAT_UNDO, posLangue)
        End Function
#End Region

        ''' <summary>
        ''' Each resource holds one entry per language, separated by ";", and posLangue is the
        ''' zero-based position. For "A;B;C", posLangue 1 returns "B". A posLangue past the last
        ''' entry throws IndexOutOfRangeException. A ";" inside a translation would shift every
        ''' later language.
        ''' </summary>
        Private Shared Function GetLocalResource(ByVal resxValue As String, ByVal posLangue As Integer) As String
            ' CChar turns the one-character string into the Char separator that Split takes; a
            ' resxValue of Nothing would raise NullReferenceException at the Split call before any
            ' index is applied.
            Return resxValue.Split(CChar(";"))(posLangue)
        End Function

        ''' <summary>
        ''' Blocks creation of instances.
        ''' </summary>
        Private Sub New()

        End Sub

    End Class
End Namespace
