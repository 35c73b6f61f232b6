' Stand-in for PowerPoint's object model (Microsoft.Office.Interop.PowerPoint): the enumerations the
' parts use, with PowerPoint's own values.
Namespace Global.Microsoft.Office.Interop.PowerPoint

    Public Enum PpWindowState
        ppWindowNormal = 1
        ppWindowMinimized = 2
        ppWindowMaximized = 3
    End Enum

    Public Enum PpViewType
        ppViewSlide = 1
        ppViewSlideMaster = 2
        ppViewNotesPage = 3
        ppViewHandoutMaster = 4
        ppViewNotesMaster = 5
        ppViewOutline = 6
        ppViewSlideSorter = 7
        ppViewTitleMaster = 8
        ppViewNormal = 9
        ppViewPrintPreview = 10
        ppViewThumbnails = 11
        ppViewMasterThumbnails = 12
    End Enum

    Public Enum PpAlertLevel
        ppAlertsNone = 1
        ppAlertsAll = 2
    End Enum

    Public Enum PpSaveAsFileType
        ppSaveAsPresentation = 1
        ppSaveAsTemplate = 5
        ppSaveAsDefault = 11
        ppSaveAsOpenXMLPresentation = 24
        ppSaveAsOpenXMLTemplate = 26
        ppSaveAsPDF = 32
        ppSaveAsXMLPresentation = 34
    End Enum

    Public Enum PpSlideLayout
        ppLayoutMixed = -2
        ppLayoutTitle = 1
        ppLayoutText = 2
        ppLayoutTitleOnly = 11
        ppLayoutBlank = 12
        ppLayoutObject = 16
        ppLayoutVerticalTitleAndText = 27
        ppLayoutVerticalTitleAndTextOverChart = 28
        ppLayoutTwoObjects = 29
        ppLayoutCustom = 32
        ppLayoutSectionHeader = 33
        ppLayoutComparison = 34
        ppLayoutContentWithCaption = 35
        ppLayoutPictureWithCaption = 36
    End Enum

    Public Enum PpPlaceholderType
        ppPlaceholderMixed = -2
        ppPlaceholderTitle = 1
        ppPlaceholderBody = 2
        ppPlaceholderCenterTitle = 3
        ppPlaceholderSubtitle = 4
        ppPlaceholderObject = 7
        ppPlaceholderTable = 12
        ppPlaceholderSlideNumber = 13
        ppPlaceholderFooter = 15
        ppPlaceholderDate = 16
        ppPlaceholderPicture = 18
    End Enum

    Public Enum PpSelectionType
        ppSelectionNone = 0
        ppSelectionSlides = 1
        ppSelectionShapes = 2
        ppSelectionText = 3
    End Enum

    Public Enum PpSlideShowState
        ppSlideShowRunning = 1
        ppSlideShowPaused = 2
        ppSlideShowBlackScreen = 3
        ppSlideShowWhiteScreen = 4
        ppSlideShowDone = 5
    End Enum

    Public Enum PpSlideShowRangeType
        ppShowAll = 1
        ppShowSlideRange = 2
        ppShowNamedSlideShow = 3
    End Enum

    Public Enum PpSlideShowAdvanceMode
        ppSlideShowManualAdvance = 1
        ppSlideShowUseSlideTimings = 2
        ppSlideShowRehearseNewTimings = 3
    End Enum

    Public Enum PpPrintOutputType
        ppPrintOutputSlides = 1
        ppPrintOutputTwoSlideHandouts = 2
        ppPrintOutputThreeSlideHandouts = 3
        ppPrintOutputSixSlideHandouts = 4
        ppPrintOutputNotesPages = 5
        ppPrintOutputOutline = 6
    End Enum

    Public Enum PpPrintRangeType
        ppPrintAll = 1
        ppPrintSelection = 2
        ppPrintCurrent = 3
        ppPrintSlideRange = 4
        ppPrintNamedSlideShow = 5
    End Enum

    Public Enum PpTextStyleType
        ppDefaultStyle = 1
        ppTitleStyle = 2
        ppBodyStyle = 3
    End Enum

    Public Enum PpSlideSizeType
        ppSlideSizeOnScreen = 1
        ppSlideSizeLetterPaper = 2
        ppSlideSizeA4Paper = 3
        ppSlideSizeCustom = 7
        ppSlideSizeOnScreen16x9 = 15
        ppSlideSizeOnScreen16x10 = 16
    End Enum

    Public Enum PpAutoSize
        ppAutoSizeMixed = -2
        ppAutoSizeNone = 0
        ppAutoSizeShapeToFitText = 1
    End Enum

    Public Enum PpParagraphAlignment
        ppAlignmentMixed = -2
        ppAlignLeft = 1
        ppAlignCenter = 2
        ppAlignRight = 3
        ppAlignJustify = 4
        ppAlignDistribute = 5
    End Enum

    Public Enum PpBulletType
        ppBulletMixed = -2
        ppBulletNone = 0
        ppBulletUnnumbered = 1
        ppBulletNumbered = 2
        ppBulletPicture = 3
    End Enum

    Public Enum PpNumberedBulletStyle
        ppBulletStyleMixed = -2
        ppBulletAlphaLCPeriod = 0
        ppBulletAlphaUCPeriod = 1
        ppBulletArabicParenRight = 2
        ppBulletArabicPeriod = 3
    End Enum

    Public Enum PpColorSchemeIndex
        ppSchemeColorMixed = -2
        ppNotSchemeColor = 0
        ppBackground = 1
        ppForeground = 2
        ppShadow = 3
        ppTitle = 4
        ppFill = 5
        ppAccent1 = 6
        ppAccent2 = 7
        ppAccent3 = 8
    End Enum

    Public Enum PpEntryEffect
        ppEffectMixed = -2
        ppEffectNone = 0
        ppEffectCut = 257
        ppEffectFade = 1793
        ppEffectSplitVerticalIn = 3588
        ppEffectAppear = 3844
        ppEffectDiamondOut = 3846
    End Enum

    Public Enum PpTransitionSpeed
        ppTransitionSpeedMixed = -2
        ppTransitionSpeedSlow = 1
        ppTransitionSpeedMedium = 2
        ppTransitionSpeedFast = 3
    End Enum

    Public Enum PpSoundEffectType
        ppSoundEffectsMixed = -2
        ppSoundNone = 0
        ppSoundStopPrevious = 1
        ppSoundFile = 2
    End Enum

    Public Enum PpAfterEffect
        ppAfterEffectMixed = -2
        ppAfterEffectNothing = 0
        ppAfterEffectHide = 1
        ppAfterEffectDim = 2
        ppAfterEffectHideOnClick = 3
    End Enum

    Public Enum PpTextLevelEffect
        ppAnimateLevelMixed = -2
        ppAnimateLevelNone = 0
        ppAnimateByFirstLevel = 1
        ppAnimateBySecondLevel = 2
        ppAnimateByAllLevels = 16
    End Enum

    Public Enum PpTextUnitEffect
        ppAnimateUnitMixed = -2
        ppAnimateByParagraph = 0
        ppAnimateByWord = 1
        ppAnimateByCharacter = 2
    End Enum

    Public Enum PpAdvanceMode
        ppAdvanceModeMixed = -2
        ppAdvanceOnClick = 1
        ppAdvanceOnTime = 2
    End Enum

    Public Enum PpMouseActivation
        ppMouseClick = 1
        ppMouseOver = 2
    End Enum

    Public Enum PpActionType
        ppActionMixed = -2
        ppActionNone = 0
        ppActionNextSlide = 1
        ppActionPreviousSlide = 2
        ppActionFirstSlide = 3
        ppActionLastSlide = 4
        ppActionEndShow = 6
        ppActionHyperlink = 7
        ppActionNamedSlideShow = 10
        ppActionPlay = 12
    End Enum

    Public Enum PpMediaType
        ppMediaTypeMixed = -2
        ppMediaTypeOther = 1
        ppMediaTypeSound = 2
        ppMediaTypeMovie = 3
    End Enum

    Public Enum MsoAnimEffect
        msoAnimEffectCustom = 0
        msoAnimEffectAppear = 1
        msoAnimEffectFly = 2
        msoAnimEffectFade = 10
        msoAnimEffectWave = 82
    End Enum

    Public Enum MsoAnimTriggerType
        msoAnimTriggerMixed = -1
        msoAnimTriggerNone = 0
        msoAnimTriggerOnPageClick = 1
        msoAnimTriggerWithPrevious = 2
        msoAnimTriggerAfterPrevious = 3
        msoAnimTriggerOnShapeClick = 4
    End Enum

    Public Enum MsoAnimAfterEffect
        msoAnimAfterEffectMixed = -1
        msoAnimAfterEffectNone = 0
        msoAnimAfterEffectDim = 1
        msoAnimAfterEffectHide = 2
        msoAnimAfterEffectHideOnNextClick = 3
    End Enum

    Public Enum MsoAnimateByLevel
        msoAnimateLevelMixed = -1
        msoAnimateLevelNone = 0
        msoAnimateTextByAllLevels = 1
        msoAnimateTextByFirstLevel = 2
    End Enum

    Public Enum PpTabStopType
        ppTabStopMixed = -2
        ppTabStopLeft = 1
        ppTabStopCenter = 2
        ppTabStopRight = 3
        ppTabStopDecimal = 4
    End Enum

End Namespace
