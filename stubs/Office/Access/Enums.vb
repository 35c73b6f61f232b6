' Stand-in for Access's object model (Microsoft.Office.Interop.Access): Access can't run here.
' The enumerations the parts use, with Access's own values.
Namespace Global.Microsoft.Office.Interop.Access

    Public Enum AcObjectType
        acDefault = -1
        acTable = 0
        acQuery = 1
        acForm = 2
        acReport = 3
        acMacro = 4
        acModule = 5
        acDataAccessPage = 6
        acServerView = 7
        acDiagram = 8
        acStoredProcedure = 9
        acFunction = 10
    End Enum

    Public Enum AcView
        acViewNormal = 0
        acViewDesign = 1
        acViewPreview = 2
        acViewPivotTable = 3
        acViewPivotChart = 4
        acViewReport = 5
        acViewLayout = 6
        acDesign = 1
    End Enum

    Public Enum AcFormView
        acNormal = 0
        acDesign = 1
        acPreview = 2
        acFormDS = 3
        acFormPivotTable = 4
        acFormPivotChart = 5
        acLayout = 6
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
        acGroupLevel2Header = 7
        acGroupLevel2Footer = 8
    End Enum

    Public Enum AcOpenDataMode
        acAdd = 0
        acEdit = 1
        acReadOnly = 2
    End Enum

    Public Enum AcFormOpenDataMode
        acFormPropertySettings = -1
        acFormAdd = 0
        acFormEdit = 1
        acFormReadOnly = 2
    End Enum

    Public Enum AcWindowMode
        acWindowNormal = 0
        acHidden = 1
        acIcon = 2
        acDialog = 3
    End Enum

    Public Enum AcCloseSave
        acSavePrompt = 0
        acSaveYes = 1
        acSaveNo = 2
    End Enum

    Public Enum AcControlType
        acLabel = 100
        acRectangle = 101
        acLine = 102
        acImage = 103
        acCommandButton = 104
        acOptionButton = 105
        acCheckBox = 106
        acOptionGroup = 107
        acBoundObjectFrame = 108
        acTextBox = 109
        acListBox = 110
        acComboBox = 111
        acSubform = 112
        acObjectFrame = 114
        acPageBreak = 118
        acCustomControl = 119
        acToggleButton = 122
        acTabCtl = 123
        acPage = 124
    End Enum

    Public Enum AcSysCmdAction
        acSysCmdInitMeter = 1
        acSysCmdUpdateMeter = 2
        acSysCmdRemoveMeter = 3
        acSysCmdSetStatus = 4
        acSysCmdClearStatus = 5
        acSysCmdRuntime = 6
        acSysCmdAccessVer = 7
        acSysCmdIniFile = 8
        acSysCmdAccessDir = 9
        acSysCmdGetObjectState = 10
    End Enum

    ''' <summary>Bits that SysCmd(acSysCmdGetObjectState) answers.</summary>
    Public Enum AcObjState
        acObjStateOpen = 1
        acObjStateDirty = 2
        acObjStateNew = 4
    End Enum

    Public Enum AcSearchDirection
        acUp = 0
        acDown = 1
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
        acNotBetween = 1
        acEqual = 2
        acNotEqual = 3
        acGreaterThan = 4
        acLessThan = 5
        acGreaterThanOrEqual = 6
        acLessThanOrEqual = 7
    End Enum

    Public Enum AcFormatConditionType
        acFieldValue = 0
        acExpression = 1
        acFieldHasFocus = 2
        acDataBar = 3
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
        dbBinary = 9
        dbText = 10
        dbLongBinary = 11
        dbMemo = 12
        dbGUID = 15
        dbBigInt = 16
        dbDecimal = 20
    End Enum

    Public Enum FieldAttributeEnum
        dbFixedField = 1
        dbVariableField = 2
        dbAutoIncrField = 16
        dbUpdatableField = 32
        dbSystemField = 8192
        dbHyperlinkField = 32768
    End Enum

    Public Enum RecordsetTypeEnum
        dbOpenTable = 1
        dbOpenDynaset = 2
        dbOpenSnapshot = 4
        dbOpenForwardOnly = 8
        dbOpenDynamic = 16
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
        dbQSPTBulk = 144
        dbQCompound = 160
        dbQProcedure = 224
        dbQAction = 240
    End Enum

End Namespace
