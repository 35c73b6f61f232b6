' Stand-in for Word's object model (Microsoft.Office.Interop.Word): its enumerations, with Word's
' real values, for the members that the Word parts call.
Namespace Global.Microsoft.Office.Interop.Word

    ''' <summary>
    ''' Copies a subset of Word's enumerations with their numeric values. Several enumerations list
    ''' only some of Word's members, so code that names a member Word has but this stub lacks will
    ''' not compile here. For example, WdStoryType holds only wdMainTextStory out of Word's many
    ''' story types.
    ''' </summary>
    Public Enum WdViewType
        wdNormalView = 1
        wdOutlineView = 2
        wdPrintView = 3
        wdPrintPreview = 4
        wdMasterView = 5
        wdWebView = 6
        wdReadingView = 7
        wdConflictView = 8
    End Enum

    Public Enum WdWindowState
        wdWindowStateNormal = 0
        wdWindowStateMaximize = 1
        wdWindowStateMinimize = 2
    End Enum

    Public Enum WdSaveOptions
        wdDoNotSaveChanges = 0
        wdSaveChanges = -1
        wdPromptToSaveChanges = -2
    End Enum

    Public Enum WdBorderType
        wdBorderTop = -1
        wdBorderLeft = -2
        wdBorderBottom = -3
        wdBorderRight = -4
        wdBorderHorizontal = -5
        wdBorderVertical = -6
        wdBorderDiagonalDown = -7
        wdBorderDiagonalUp = -8
    End Enum

    Public Enum WdCellVerticalAlignment
        wdCellAlignVerticalTop = 0
        wdCellAlignVerticalCenter = 1
        wdCellAlignVerticalBottom = 3
    End Enum

    Public Enum WdColor
        wdColorAutomatic = -16777216
        wdColorBlack = 0
        wdColorWhite = 16777215
        wdColorRed = 255
        wdColorBlue = 16711680
    End Enum

    Public Enum WdContentControlType
        wdContentControlRichText = 0
        wdContentControlText = 1
        wdContentControlPicture = 2
        wdContentControlComboBox = 3
        wdContentControlDropdownList = 4
        wdContentControlBuildingBlockGallery = 5
        wdContentControlDate = 6
        wdContentControlGroup = 7
        wdContentControlCheckBox = 8
    End Enum

    Public Enum WdDefaultFilePath
        wdDocumentsPath = 0
        wdPicturesPath = 1
        wdUserTemplatesPath = 2
        wdWorkgroupTemplatesPath = 3
    End Enum

    Public Enum WdDocPartInsertOptions
        wdInsertContent = 0
        wdInsertParagraph = 1
        wdInsertPage = 2
    End Enum

    Public Enum WdDocumentType
        wdTypeDocument = 0
        wdTypeTemplate = 1
    End Enum

    Public Enum WdFieldType
        wdFieldEmpty = -1
        wdFieldIndexEntry = 4
        wdFieldSequence = 12
        wdFieldTOC = 13
        wdFieldQuote = 35
        wdFieldPageRef = 37
        wdFieldOCX = 87
        wdFieldCitation = 96
    End Enum

    Public Enum WdGoToItem
        wdGoToBookmark = -1
        wdGoToPage = 1
        wdGoToLine = 3
    End Enum

    Public Enum WdGoToDirection
        wdGoToFirst = 1
        wdGoToLast = -1
        wdGoToNext = 2
        wdGoToAbsolute = 1
        wdGoToPrevious = 3
    End Enum

    Public Enum WdHeaderFooterIndex
        wdHeaderFooterPrimary = 1
        wdHeaderFooterFirstPage = 2
        wdHeaderFooterEvenPages = 3
    End Enum

    Public Enum WdHeadingSeparator
        wdHeadingSeparatorNone = 0
        wdHeadingSeparatorBlankLine = 1
    End Enum

    Public Enum WdIndexFormat
        wdIndexTemplate = 0
        wdIndexClassic = 1
        wdIndexFancy = 2
        wdIndexModern = 3
        wdIndexBulleted = 4
        wdIndexFormal = 5
        wdIndexSimple = 6
    End Enum

    Public Enum WdInformation
        wdActiveEndAdjustedPageNumber = 1
        wdActiveEndSectionNumber = 2
        wdActiveEndPageNumber = 3
        wdNumberOfPagesInDocument = 4
        wdHorizontalPositionRelativeToPage = 5
        wdVerticalPositionRelativeToPage = 6
        wdFirstCharacterLineNumber = 10
    End Enum

    Public Enum WdLineStyle
        wdLineStyleNone = 0
        wdLineStyleSingle = 1
        wdLineStyleDot = 2
        wdLineStyleDashSmallGap = 3
        wdLineStyleDouble = 7
    End Enum

    Public Enum WdLineWidth
        wdLineWidth025pt = 2
        wdLineWidth050pt = 4
        wdLineWidth075pt = 6
        wdLineWidth100pt = 8
        wdLineWidth150pt = 12
        wdLineWidth225pt = 18
        wdLineWidth300pt = 24
        wdLineWidth450pt = 36
        wdLineWidth600pt = 48
    End Enum

    Public Enum WdListNumberStyle
        wdListNumberStyleArabic = 0
        wdListNumberStyleUppercaseRoman = 1
        wdListNumberStyleLowercaseRoman = 2
        wdListNumberStyleUppercaseLetter = 3
        wdListNumberStyleLowercaseLetter = 4
    End Enum

    Public Enum WdListType
        wdListNoNumbering = 0
        wdListListNumOnly = 1
        wdListBullet = 2
        wdListSimpleNumbering = 3
        wdListOutlineNumbering = 4
        wdListMixedNumbering = 5
        wdListPictureBullet = 6
    End Enum

    Public Enum WdMailMergeMainDocType
        wdNotAMergeDocument = -1
        wdFormLetters = 0
        wdMailingLabels = 1
        wdEnvelopes = 2
        wdCatalog = 3
        wdEMail = 4
        wdFax = 5
    End Enum

    Public Enum WdMailMergeState
        wdNormalDocument = 0
        wdMainDocumentOnly = 1
        wdMainAndDataSource = 2
        wdMainAndHeader = 3
        wdMainAndSourceAndHeader = 4
        wdDataSource = 5
    End Enum

    Public Enum WdMeasurementUnits
        wdInches = 0
        wdCentimeters = 1
        wdMillimeters = 2
        wdPoints = 3
        wdPicas = 4
    End Enum

    Public Enum WdNoteNumberStyle
        wdNoteNumberStyleArabic = 0
        wdNoteNumberStyleUppercaseRoman = 1
        wdNoteNumberStyleLowercaseRoman = 2
        wdNoteNumberStyleUppercaseLetter = 3
        wdNoteNumberStyleLowercaseLetter = 4
    End Enum

    Public Enum WdOrientation
        wdOrientPortrait = 0
        wdOrientLandscape = 1
    End Enum

    Public Enum WdOutlineLevel
        wdOutlineLevel1 = 1
        wdOutlineLevel2 = 2
        wdOutlineLevel3 = 3
        wdOutlineLevel4 = 4
        wdOutlineLevel5 = 5
        wdOutlineLevel6 = 6
        wdOutlineLevel7 = 7
        wdOutlineLevel8 = 8
        wdOutlineLevel9 = 9
        wdOutlineLevelBodyText = 10
    End Enum

    Public Enum WdPageFit
        wdPageFitNone = 0
        wdPageFitFullPage = 1
        wdPageFitBestFit = 2
        wdPageFitTextFit = 3
    End Enum

    Public Enum WdParagraphAlignment
        wdAlignParagraphLeft = 0
        wdAlignParagraphCenter = 1
        wdAlignParagraphRight = 2
        wdAlignParagraphJustify = 3
    End Enum

    Public Enum WdProtectionType
        wdNoProtection = -1
        wdAllowOnlyRevisions = 0
        wdAllowOnlyComments = 1
        wdAllowOnlyFormFields = 2
        wdAllowOnlyReading = 3
    End Enum

    Public Enum WdBuiltInProperty
        wdPropertyTitle = 1
        wdPropertySubject = 2
        wdPropertyAuthor = 3
        wdPropertyKeywords = 4
        wdPropertyComments = 5
    End Enum

    Public Enum WdSeekView
        wdSeekMainDocument = 0
        wdSeekPrimaryHeader = 1
        wdSeekFirstPageHeader = 2
        wdSeekEvenPagesHeader = 3
        wdSeekPrimaryFooter = 4
    End Enum

    Public Enum WdTaskPanes
        wdTaskPaneFormatting = 0
        wdTaskPaneRevealFormatting = 1
        wdTaskPaneMailMerge = 2
        wdTaskPaneTranslate = 3
        wdTaskPaneSearch = 4
        wdTaskPaneXMLStructure = 5
        wdTaskPaneDocumentProtection = 6
        wdTaskPaneDocumentActions = 7
        wdTaskPaneHelp = 9
        wdTaskPaneResearch = 10
        wdTaskPaneFaxService = 11
        wdTaskPaneXMLDocument = 12
        wdTaskPaneSignature = 14
        wdTaskPaneStyleInspector = 15
        wdTaskPaneApplyStyles = 17
        wdTaskPaneProofing = 20
        wdTaskPaneXMLMapping = 21
        wdTaskPaneRevPaneFlex = 22
        wdTaskPaneThesaurus = 23
    End Enum

    Public Enum WdThemeColorIndex
        wdNotThemeColor = -1
        wdThemeColorMainDark1 = 0
        wdThemeColorMainLight1 = 1
        wdThemeColorMainDark2 = 2
        wdThemeColorMainLight2 = 3
        wdThemeColorAccent1 = 4
        wdThemeColorAccent2 = 5
        wdThemeColorAccent3 = 6
        wdThemeColorAccent4 = 7
        wdThemeColorAccent5 = 8
        wdThemeColorAccent6 = 9
    End Enum

    Public Enum WdUnits
        wdCharacter = 1
        wdWord = 2
        wdSentence = 3
        wdParagraph = 4
        wdLine = 5
        wdStory = 6
    End Enum

    Public Enum WdStoryType
        wdMainTextStory = 1
    End Enum

    Public Enum WdSaveFormat
        wdFormatDocument = 0
        wdFormatTemplate = 1
        wdFormatText = 2
        wdFormatXMLDocument = 12
        wdFormatXMLTemplate = 14
        wdFormatPDF = 17
        wdFormatDocumentDefault = 16
    End Enum

End Namespace
