' Stand-in for Access's object model (Microsoft.Office.Interop.Access): Access can't run here.
' The enumerations the parts use, with Access's own values.
Namespace Global.Microsoft.Office.Interop.Access

    Public Enum AcObjectType
        acDefault = -1
        acTable = 0
        acQuery = 1
        acForm = 2
        acReport = 3
        acDataAccessPage = 6
    End Enum

    ''' <summary>
    ''' AcView here lacks acViewPivotChart, which Access defines with the value 4 between
    ''' acViewPivotTable and acViewReport.
    ''' </summary>
    Public Enum AcView
        acViewNormal = 0
        acViewDesign = 1
        acViewPreview = 2
        acViewPivotTable = 3
        acViewReport = 5
        acViewLayout = 6
        ''' <summary>
        ''' Access defines acDesign only in AcFormView, not in AcView; this stub adds it to AcView
        ''' as well, with the value 1.
        ''' </summary>
        acDesign = 1
    End Enum

    Public Enum AcFormView
        acNormal = 0
        acDesign = 1
        acFormDS = 3
        acFormPivotTable = 4
    End Enum

    Public Enum AcCurrentView
        acCurViewDesign = 0
        acCurViewFormBrowse = 1
        acCurViewDatasheet = 2
        acCurViewPivotTable = 3
        acCurViewPivotChart = 4
        acCurViewPreview = 5
        acCurViewReportBrowse = 6
        acCurViewLayout = 7
    End Enum

    Public Enum AcSection
        acDetail = 0
        acHeader = 1
        acFooter = 2
        acPageHeader = 3
        acPageFooter = 4
        acGroupLevel1Header = 5
        acGroupLevel1Footer = 6
    End Enum

    Public Enum AcOpenDataMode
        acEdit = 1
    End Enum

    Public Enum AcFormOpenDataMode
        acFormPropertySettings = -1
    End Enum

    Public Enum AcWindowMode
        acWindowNormal = 0
        acDialog = 3
    End Enum

    Public Enum AcCloseSave
        acSavePrompt = 0
        acSaveYes = 1
        acSaveNo = 2
    End Enum

    Public Enum AcControlType
        acLabel = 100
        acLine = 102
        acOptionButton = 105
        acOptionGroup = 107
        acTextBox = 109
        acComboBox = 111
        acSubform = 112
    End Enum

    Public Enum AcSysCmdAction
        acSysCmdGetObjectState = 10
    End Enum

    ''' <summary>Bits that SysCmd(acSysCmdGetObjectState) answers.</summary>
    Public Enum AcObjState
        acObjStateOpen = 1
        acObjStateDirty = 2
        acObjStateNew = 4
    End Enum

    Public Enum AcSearchDirection
        acSearchAll = 2
    End Enum

    Public Enum AcFindMatch
        acAnywhere = 0
        acEntire = 1
        acStart = 2
    End Enum

    Public Enum AcFindField
        acCurrent = -1
        acAll = 0
    End Enum

    Public Enum AcFormatConditionOperator
        acBetween = 0
        acGreaterThanOrEqual = 6
    End Enum

    Public Enum AcFormatConditionType
        acFieldValue = 0
    End Enum

End Namespace

Namespace Global.Microsoft.Office.Interop.Access.Dao

    Public Enum DataTypeEnum
        dbBoolean = 1
        dbByte = 2
        dbInteger = 3
        dbLong = 4
        dbCurrency = 5
        dbSingle = 6
        dbDouble = 7
        dbDate = 8
        dbText = 10
        dbMemo = 12
        dbGUID = 15
        dbDecimal = 20
    End Enum

    Public Enum FieldAttributeEnum
        dbAutoIncrField = 16
    End Enum

    Public Enum RecordsetTypeEnum
        dbOpenTable = 1
        dbOpenSnapshot = 4
    End Enum

    Public Enum RelationAttributeEnum
        dbRelationUpdateCascade = 256
        dbRelationDeleteCascade = 4096
    End Enum

    Public Enum QueryDefTypeEnum
        dbQSelect = 0
        dbQCrosstab = 16
        dbQDelete = 32
        dbQUpdate = 48
        dbQAppend = 64
        dbQMakeTable = 80
        dbQDDL = 96
        dbQSQLPassThrough = 112
        dbQSetOperation = 128
        dbQAction = 240
    End Enum

End Namespace
