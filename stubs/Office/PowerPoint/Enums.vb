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
        ppViewNormal = 9
        ppViewPrintPreview = 10
        ppViewThumbnails = 11
        ppViewMasterThumbnails = 12
    End Enum

    Public Enum PpSaveAsFileType
        ppSaveAsTemplate = 5
        ppSaveAsDefault = 11
        ppSaveAsOpenXMLTemplate = 26
        ppSaveAsXMLPresentation = 34
    End Enum

    Public Enum PpSlideLayout
        ppLayoutTitle = 1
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
        ppPlaceholderTitle = 1
        ppPlaceholderBody = 2
        ppPlaceholderCenterTitle = 3
        ppPlaceholderSubtitle = 4
        ppPlaceholderObject = 7
    End Enum

    Public Enum PpSelectionType
        ppSelectionNone = 0
        ppSelectionSlides = 1
        ppSelectionShapes = 2
        ppSelectionText = 3
    End Enum

    ''' <summary>
    ''' Only ppSlideShowRunning is declared. PowerPoint's PpSlideShowState also has paused,
    ''' black-screen, white-screen and done states.
    ''' </summary>
    Public Enum PpSlideShowState
        ppSlideShowRunning = 1
    End Enum

    Public Enum PpSlideShowRangeType
        ppShowAll = 1
        ppShowSlideRange = 2
        ppShowNamedSlideShow = 3
    End Enum

    Public Enum PpSlideShowAdvanceMode
        ppSlideShowUseSlideTimings = 2
    End Enum

    Public Enum PpPrintOutputType
        ppPrintOutputSlides = 1
        ppPrintOutputTwoSlideHandouts = 2
    End Enum

    Public Enum PpPrintRangeType
        ppPrintAll = 1
    End Enum

    Public Enum PpTextStyleType
        ppBodyStyle = 3
    End Enum

    Public Enum PpSlideSizeType
        ppSlideSizeA4Paper = 3
        ppSlideSizeOnScreen16x9 = 15
    End Enum

    Public Enum PpParagraphAlignment
        ppAlignLeft = 1
        ppAlignRight = 3
    End Enum

    Public Enum PpBulletType
        ppBulletNone = 0
        ppBulletUnnumbered = 1
    End Enum

    Public Enum PpNumberedBulletStyle
        ppBulletArabicPeriod = 3
    End Enum

    Public Enum PpEntryEffect
        ppEffectMixed = -2
        ppEffectNone = 0
        ppEffectSplitVerticalIn = 3588
        ppEffectDiamondOut = 3846
    End Enum

    Public Enum PpSoundEffectType
        ppSoundEffectsMixed = -2
        ppSoundNone = 0
        ppSoundFile = 2
    End Enum

    Public Enum PpAfterEffect
        ppAfterEffectNothing = 0
    End Enum

    Public Enum PpTextLevelEffect
        ppAnimateByAllLevels = 16
    End Enum

    Public Enum PpTextUnitEffect
        ppAnimateByParagraph = 0
    End Enum

    Public Enum PpAdvanceMode
        ppAdvanceOnClick = 1
    End Enum

    Public Enum PpMouseActivation
        ppMouseClick = 1
        ppMouseOver = 2
    End Enum

    Public Enum PpActionType
        ppActionNone = 0
        ppActionHyperlink = 7
    End Enum

    Public Enum PpMediaType
        ppMediaTypeOther = 1
        ppMediaTypeMovie = 3
    End Enum

    Public Enum MsoAnimEffect
        msoAnimEffectAppear = 1
        msoAnimEffectFly = 2
        msoAnimEffectWave = 82
    End Enum

    Public Enum MsoAnimTriggerType
        msoAnimTriggerOnPageClick = 1
        msoAnimTriggerWithPrevious = 2
    End Enum

    Public Enum MsoAnimAfterEffect
        msoAnimAfterEffectNone = 0
        msoAnimAfterEffectHide = 2
    End Enum

    Public Enum PpTabStopType
        ppTabStopLeft = 1
    End Enum

End Namespace
