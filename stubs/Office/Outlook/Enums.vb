' Stand-in for Outlook's object model (Microsoft.Office.Interop.Outlook): the enumerations the parts use,
' with Outlook's values.
Namespace Global.Microsoft.Office.Interop.Outlook

    ''' <summary>
    ''' Each enumeration here declares only some of Outlook's members (OlWindowState, for one, has
    ''' no olMinimized), so code that names a member left out will not build against this stub,
    ''' although it would against Outlook.
    ''' </summary>
    Public Enum OlDefaultFolders
        olFolderDeletedItems = 3
        olFolderOutbox = 4
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderCalendar = 9
        olFolderContacts = 10
        olFolderJournal = 11
        olFolderNotes = 12
        olFolderTasks = 13
        olFolderDrafts = 16
        olFolderJunk = 23
    End Enum

    Public Enum OlItemType
        olMailItem = 0
        olAppointmentItem = 1
        olContactItem = 2
        olTaskItem = 3
        olJournalItem = 4
        olNoteItem = 5
        olPostItem = 6
        olDistributionListItem = 7
    End Enum

    Public Enum OlWindowState
        olMaximized = 0
        olNormalWindow = 2
    End Enum

    Public Enum OlInspectorClose
        olSave = 0
        olDiscard = 1
    End Enum

    Public Enum OlFolderDisplayMode
        olFolderDisplayNormal = 0
    End Enum

    Public Enum OlUserPropertyType
        olText = 1
    End Enum

    Public Enum OlViewSaveOption
        olViewSaveOptionThisFolderEveryone = 0
        olViewSaveOptionThisFolderOnlyMe = 1
        olViewSaveOptionAllFoldersOfType = 2
    End Enum

    Public Enum OlViewType
        olTableView = 0
        olCalendarView = 2
        olIconView = 3
        olBusinessCardView = 5
        olPeopleView = 7
    End Enum

    Public Enum OlPane
        olPreview = 3
        olNavigationPane = 4
    End Enum

    Public Enum OlImportance
        olImportanceNormal = 1
        olImportanceHigh = 2
    End Enum

    Public Enum OlAccountType
        olExchange = 0
        olPop3 = 2
        olEas = 4
    End Enum

    Public Enum OlExchangeConnectionMode
        olNoExchange = 0
        olOffline = 100
        olCachedOffline = 200
    End Enum

    Public Enum OlCalendarViewMode
        olCalendarViewDay = 0
        olCalendarViewWeek = 1
        olCalendarViewMonth = 2
        olCalendarView5DayWeek = 4
    End Enum

    Public Enum OlIconViewPlacement
        olIconDoNotArrange = 0
        olIconSortAndAutoArrange = 3
    End Enum

    Public Enum OlFlagStatus
        olFlagMarked = 2
    End Enum

    Public Enum OlCategoryColor
        olCategoryColorNone = 0
        olCategoryColorRed = 1
        olCategoryColorGreen = 5
        olCategoryColorBlue = 8
    End Enum

    Public Enum OlBusyStatus
        olBusy = 2
        olOutOfOffice = 3
    End Enum

    Public Enum OlAttachmentType
        olByValue = 1
        olEmbeddeditem = 5
    End Enum

    Public Enum OlRecurrenceState
        olApptNotRecurring = 0
    End Enum

    Public Enum OlRuleType
        olRuleReceive = 0
    End Enum

    Public Enum OlMeetingStatus
        olMeeting = 1
    End Enum

    Public Enum OlMeetingRecipientType
        olRequired = 1
        olOptional = 2
    End Enum

End Namespace
