' Stand-in for Office's shared object model (Microsoft.Office.Core): the enumerations the parts and
' the application stand-ins use, with Office's own values.
Namespace Global.Microsoft.Office.Core

    Public Enum MsoShapeType
        msoShapeTypeMixed = -2
        msoAutoShape = 1
        msoCallout = 2
        msoChart = 3
        msoComment = 4
        msoFreeform = 5
        msoGroup = 6
        msoEmbeddedOLEObject = 7
        msoFormControl = 8
        msoLine = 9
        msoLinkedOLEObject = 10
        msoLinkedPicture = 11
        msoOLEControlObject = 12
        msoPicture = 13
        msoPlaceholder = 14
        msoTextEffect = 15
        msoMedia = 16
        msoTextBox = 17
        msoScriptAnchor = 18
        msoTable = 19
        msoCanvas = 20
        msoDiagram = 21
        msoInk = 22
        msoInkComment = 23
        msoSmartArt = 24
    End Enum

    ''' <summary>
    ''' Only some of Office's shapes are listed here. A number Office defines beyond these still
    ''' converts to this type but has no name.
    ''' </summary>
    Public Enum MsoAutoShapeType
        msoShapeMixed = -2
        msoShapeRectangle = 1
        msoShapeRoundedRectangle = 5
        msoShapeIsoscelesTriangle = 7
        msoShapeOval = 9
        msoShapeRightArrow = 33
        msoShapeNotchedRightArrow = 50
        msoShapeFlowchartProcess = 61
        msoShapeFlowchartAlternateProcess = 62
        msoShapeFlowchartPredefinedProcess = 65
        msoShapeFlowchartInternalStorage = 66
        msoShapeHorizontalScroll = 102
        msoShapeActionButtonCustom = 125
        msoShapeActionButtonSound = 135
        msoShapeActionButtonMovie = 136
    End Enum

    Public Enum MsoFillType
        msoFillMixed = -2
        msoFillSolid = 1
        msoFillPatterned = 2
        msoFillGradient = 3
        msoFillTextured = 4
        msoFillBackground = 5
        msoFillPicture = 6
    End Enum

    Public Enum MsoThemeColorIndex
        msoThemeColorMixed = -2
        msoNotThemeColor = 0
        msoThemeColorDark1 = 1
        msoThemeColorLight1 = 2
        msoThemeColorDark2 = 3
        msoThemeColorLight2 = 4
        msoThemeColorAccent1 = 5
        msoThemeColorAccent2 = 6
        msoThemeColorAccent3 = 7
        msoThemeColorAccent4 = 8
        msoThemeColorAccent5 = 9
        msoThemeColorAccent6 = 10
        msoThemeColorHyperlink = 11
        msoThemeColorFollowedHyperlink = 12
        msoThemeColorText1 = 13
        msoThemeColorBackground1 = 14
        msoThemeColorText2 = 15
        msoThemeColorBackground2 = 16
    End Enum

    Public Enum MsoThemeColorSchemeIndex
        msoThemeDark1 = 1
        msoThemeLight1 = 2
        msoThemeDark2 = 3
        msoThemeLight2 = 4
        msoThemeAccent1 = 5
        msoThemeAccent2 = 6
        msoThemeAccent3 = 7
        msoThemeAccent4 = 8
        msoThemeAccent5 = 9
        msoThemeAccent6 = 10
        msoThemeHyperlink = 11
        msoThemeFollowedHyperlink = 12
    End Enum

    Public Enum MsoFontLanguageIndex
        msoThemeLatin = 1
        msoThemeEastAsian = 2
        msoThemeComplexScript = 3
    End Enum

    Public Enum MsoShadowStyle
        msoShadowStyleMixed = -2
        msoShadowStyleInnerShadow = 1
        msoShadowStyleOuterShadow = 2
    End Enum

    Public Enum MsoPresetTextEffect
        msoTextEffectMixed = -2
        msoTextEffect1 = 0
        msoTextEffect33 = 32
        msoTextEffect35 = 34
    End Enum

    Public Enum MsoPresetTextEffectShape
        msoTextEffectShapeMixed = -2
        msoTextEffectShapePlainText = 1
        msoTextEffectShapeCascadeDown = 40
    End Enum

    Public Enum MsoLineDashStyle
        msoLineDashStyleMixed = -2
        msoLineSolid = 1
        msoLineSquareDot = 2
        msoLineRoundDot = 3
        msoLineDash = 4
        msoLineDashDot = 5
        msoLineDashDotDot = 6
        msoLineLongDash = 7
        msoLineLongDashDot = 8
        msoLineLongDashDotDot = 9
        msoLineSysDash = 10
        msoLineSysDot = 11
        msoLineSysDashDot = 12
    End Enum

    Public Enum MsoLineStyle
        msoLineStyleMixed = -2
        msoLineSingle = 1
        msoLineThinThin = 2
        msoLineThinThick = 3
        msoLineThickThin = 4
        msoLineThickBetweenThin = 5
    End Enum

    Public Enum MsoScaleFrom
        msoScaleFromTopLeft = 0
        msoScaleFromMiddle = 1
        msoScaleFromBottomRight = 2
    End Enum

    Public Enum MsoPictureColorType
        msoPictureMixed = -2
        msoPictureAutomatic = 1
        msoPictureGrayscale = 2
        msoPictureBlackAndWhite = 3
        msoPictureWatermark = 4
    End Enum

    Public Enum MsoShapeStyleIndex
        msoShapeStyleMixed = -2
        msoShapeStyleNotAPreset = 0
    End Enum

    Public Enum MsoOrientation
        msoOrientationMixed = -2
        msoOrientationHorizontal = 1
        msoOrientationVertical = 2
    End Enum

    Public Enum MsoTextOrientation
        msoTextOrientationMixed = -2
        msoTextOrientationHorizontal = 1
        msoTextOrientationUpward = 2
        msoTextOrientationDownward = 3
        msoTextOrientationVerticalFarEast = 4
        msoTextOrientationVertical = 5
        msoTextOrientationHorizontalRotatedFarEast = 6
    End Enum

    Public Enum MsoLanguageID
        msoLanguageIDMixed = -2
        msoLanguageIDNone = 0
        msoLanguageIDEnglishUS = 1033
        msoLanguageIDFrench = 1036
    End Enum

    Public Enum MsoAppLanguageID
        msoLanguageIDInstall = 1
        msoLanguageIDUI = 2
        msoLanguageIDHelp = 3
        msoLanguageIDExeMode = 4
        msoLanguageIDUIPrevious = 5
    End Enum

    Public Enum MsoPresetCamera
        msoPresetCameraMixed = -2
        msoCameraOrthographicFront = 19
        msoCameraIsometricLeftDown = 25
        msoCameraPerspectiveFront = 48
    End Enum

    Public Enum MsoLightRigType
        msoLightRigMixed = -2
        msoLightRigThreePoint = 13
        msoLightRigBalanced = 14
        msoLightRigSoft = 15
    End Enum

    Public Enum MsoHyperlinkType
        msoHyperlinkRange = 0
        msoHyperlinkShape = 1
        msoHyperlinkInlineShape = 2
    End Enum

    Public Enum MsoGradientColorType
        msoGradientColorMixed = -2
        msoGradientOneColor = 1
        msoGradientTwoColors = 2
        msoGradientPresetColors = 3
        msoGradientMultiColor = 4
    End Enum

    Public Enum MsoGradientStyle
        msoGradientMixed = -2
        msoGradientHorizontal = 1
        msoGradientVertical = 2
        msoGradientDiagonalUp = 3
        msoGradientDiagonalDown = 4
        msoGradientFromCorner = 5
        msoGradientFromTitle = 6
        msoGradientFromCenter = 7
    End Enum

    Public Enum MsoPresetGradientType
        msoPresetGradientMixed = -2
        msoGradientEarlySunset = 1
    End Enum

    Public Enum MsoColorType
        msoColorTypeMixed = -2
        msoColorTypeRGB = 1
        msoColorTypeScheme = 2
        msoColorTypeCMYK = 3
        msoColorTypeCMS = 4
        msoColorTypeInk = 5
    End Enum

    Public Enum MsoDocProperties
        msoPropertyTypeNumber = 1
        msoPropertyTypeBoolean = 2
        msoPropertyTypeDate = 3
        msoPropertyTypeString = 4
        msoPropertyTypeFloat = 5
    End Enum

    Public Enum MsoVerticalAnchor
        msoVerticalAnchorMixed = -2
        msoAnchorTop = 1
        msoAnchorTopBaseline = 2
        msoAnchorMiddle = 3
        msoAnchorBottom = 4
        msoAnchorBottomBaseLine = 5
    End Enum

    Public Enum MsoTabStopType
        msoTabStopMixed = -2
        msoTabStopLeft = 1
        msoTabStopCenter = 2
        msoTabStopRight = 3
        msoTabStopDecimal = 4
    End Enum

    Public Enum MsoTextUnderlineType
        msoUnderlineMixed = -2
        msoNoUnderline = 0
        msoUnderlineWords = 1
        msoUnderlineSingleLine = 2
    End Enum

    Public Enum MsoParagraphAlignment
        msoAlignMixed = -2
        msoAlignLeft = 1
        msoAlignCenter = 2
        msoAlignRight = 3
        msoAlignJustify = 4
        msoAlignDistribute = 5
        msoAlignThaiDistribute = 6
        msoAlignJustifyLow = 7
    End Enum

    Public Enum MsoBulletType
        msoBulletMixed = -2
        msoBulletNone = 0
        msoBulletUnnumbered = 1
        msoBulletNumbered = 2
        msoBulletPicture = 3
    End Enum

    Public Enum MsoControlType
        msoControlCustom = 0
        msoControlButton = 1
        msoControlEdit = 2
        msoControlDropdown = 3
        msoControlComboBox = 4
        ''' <summary>
        ''' In this stub's CommandBarControls.Add, only this value makes a CommandBarPopup with its
        ''' own Controls. Every other type, including a number not listed here, gives a plain
        ''' CommandBarControl.
        ''' </summary>
        msoControlPopup = 10
    End Enum

End Namespace
