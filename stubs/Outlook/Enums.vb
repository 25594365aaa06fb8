' Stand-in for Microsoft Office (Outlook object model): not the real product; only the members this project calls.
' The enumerations the callers name, with the values of the published Outlook type library.
Namespace Microsoft.Office.Interop.Outlook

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

    Public Enum OlObjectClass
        olAppointment = 26
        olContact = 40
        olDistributionList = 69
        olDocument = 41
        olJournal = 42
        olMail = 43
        olNote = 44
        olPost = 45
        olTask = 48
        olSharing = 104
    End Enum

    Public Enum OlWindowState
        olMaximized = 0
        olMinimized = 1
        olNormalWindow = 2
    End Enum

    Public Enum OlInspectorClose
        olSave = 0
        olDiscard = 1
        olPromptForSave = 2
    End Enum

    Public Enum OlFolderDisplayMode
        olFolderDisplayNormal = 0
        olFolderDisplayFolderOnly = 1
        olFolderDisplayNoNavigation = 2
    End Enum

    Public Enum OlUserPropertyType
        olText = 1
        olNumber = 3
        olDateTime = 5
        olYesNo = 6
        olKeywords = 11
        olInteger = 20
    End Enum

    Public Enum OlExchangeStoreType
        olPrimaryExchangeMailbox = 0
        olExchangeMailbox = 1
        olExchangePublicFolder = 2
        olNotExchange = 3
    End Enum

    Public Enum OlExchangeConnectionMode
        olNoExchange = 0
        olOffline = 100
        olCachedOffline = 200
        olDisconnected = 300
        olCachedDisconnected = 400
        olCachedConnectedHeaders = 500
        olCachedConnectedDrizzle = 600
        olCachedConnectedFull = 700
        olOnline = 800
    End Enum

    Public Enum OlImportance
        olImportanceLow = 0
        olImportanceNormal = 1
        olImportanceHigh = 2
    End Enum

    Public Enum OlMeetingStatus
        olNonMeeting = 0
        olMeeting = 1
        olMeetingReceived = 3
        olMeetingCanceled = 5
    End Enum

    Public Enum OlBusyStatus
        olFree = 0
        olTentative = 1
        olBusy = 2
        olOutOfOffice = 3
    End Enum

    Public Enum OlCalendarViewMode
        olCalendarViewDay = 0
        olCalendarViewWeek = 1
        olCalendarViewMonth = 2
        olCalendarViewMultiDay = 3
        olCalendarView5DayWeek = 4
    End Enum

    Public Enum OlViewSaveOption
        olViewSaveOptionThisFolderEveryone = 0
        olViewSaveOptionThisFolderOnlyMe = 1
        olViewSaveOptionAllFoldersOfType = 2
    End Enum

    Public Enum OlViewType
        olTableView = 0
        olCardView = 1
        olCalendarView = 2
        olIconView = 3
        olTimelineView = 4
        olBusinessCardView = 5
    End Enum

    Public Enum OlRecurrenceState
        olApptNotRecurring = 0
        olApptMaster = 1
        olApptOccurrence = 2
        olApptException = 3
    End Enum

    Public Enum OlMeetingRecipientType
        olOrganizer = 0
        olRequired = 1
        olOptional = 2
        olResource = 3
    End Enum

    Public Enum OlFlagStatus
        olNoFlag = 0
        olFlagComplete = 1
        olFlagMarked = 2
    End Enum

    Public Enum OlRuleType
        olRuleReceive = 0
        olRuleSend = 1
    End Enum

    Public Enum OlAttachmentType
        olByValue = 1
        olByReference = 4
        olEmbeddeditem = 5
        olOLE = 6
    End Enum

    Public Enum OlNoteColor
        olBlue = 0
        olGreen = 1
        olPink = 2
        olYellow = 3
        olWhite = 4
    End Enum

    Public Enum OlCategoryColor
        olCategoryColorNone = -1
        olCategoryColorRed = 1
        olCategoryColorOrange = 2
        olCategoryColorYellow = 4
        olCategoryColorGreen = 5
        olCategoryColorBlue = 8
    End Enum

    Public Enum OlNavigationModuleType
        olModuleMail = 0
        olModuleCalendar = 1
        olModuleContacts = 2
        olModuleTasks = 3
        olModuleJournal = 4
        olModuleNotes = 5
    End Enum

End Namespace
