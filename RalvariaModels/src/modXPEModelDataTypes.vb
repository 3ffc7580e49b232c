''' <summary>
''' Shared enumerations for the model layer: ids for settings pages and client pages, reader card
''' modes, kinds of record change, results of an activity call, tags for each kind of application
''' data, activity kinds and sync kinds. The module holds only these types, with no state or
''' methods, and modSafeCasts imports it. Most enums rely on implicit numbering, so a member's value
''' is its position counted from the last explicit value. Inserting a member mid-list therefore
''' shifts every later value.
''' </summary>
Public Module modXPEModelDataTypes

    ''' <summary>
    ''' GENERAL is 1 and each following member adds one, so READER_PROFILES is 15 and
    ''' NOTIFICATION_SETTINGS_TWILIO is 29. No member has the value 0.
    ''' </summary>
    Public Enum SETTINGS_PAGE
        GENERAL = 1
        GENERAL_ADD_EDIT_DISPLAY
        GENERAL_BADGES
        GENERAL_RFID
        GENERAL_USER_DEFINED_FIELDS
        GENERAL_MUSTER_SETTINGS
        GENERAL_QUESTIONNAIRES
        GENERAL_LOGGING

        CLIENT_SETTINGS

        GENERAL_WIEGAND_FORMAT

        SERVER
        SERVER_SERVICE_SETTINGS
        SERVER_DATABASE

        DATA_MANAGER

        READER_PROFILES
        READER_PROFILES_FUNCTIONALITY
        READER_PROFILES_READER_VALIDATIONS
        READER_PROFILES_PASSWORDS
        READER_PROFILES_BADGE_SETTINGS
        READER_PROFILES_CUSTOM_DISPLAY
        READER_PROFILES_VALIDATION_COLORS
        READER_PROFILES_QUESTIONNAIRE_FIELDS
        READER_PROFILES_VISITORS
        READER_PROFILES_DOORS
        READER_PROFILES_TREND_SETTINGS
        READER_PROFILES_MUSTERS

        NOTIFICATION_SETTINGS_GENERAL
        NOTIFICATION_SETTINGS_EMAIL
        NOTIFICATION_SETTINGS_TWILIO

    End Enum

    ''' <summary>
    ''' LOGIN is the only negative page; the rest run from 0 to 21 with no gaps. GUARD, EDIT_INFO
    ''' and ENROLL_EDUCATION are the client's names of VISITOR, ADD_EDIT_INFO and EDUCATION_ENROLL.
    ''' </summary>
    Public Enum GUARD_PAGES
        LOGIN = -1
        VISITOR = CInt(0)
        ALERTS = CInt(1)
        ACTIVITY = CInt(2)
        MUSTER = CInt(3)
        OCCUPANCY = CInt(4)
        EVENTS = CInt(5)
        READER_STATUS = CInt(6)
        SETTINGS = CInt(7)
        MDIHOST = CInt(8)
        ENROLL = CInt(9)
        ISSUE_BADGE = CInt(10)
        EDUCATION_ENROLL = CInt(11)
        ADD_EDIT_INFO = CInt(12)
        LIST_OCCUPANCY_CHANGES = CInt(13)
        QUESTIONNAIRE = CInt(14)
        BLUVISION_ENROLL = CInt(15)
        ALARMS = CInt(16)
        MAP_VIEW = CInt(17)
        MAP_DATA_VIEW = CInt(18)
        HEALTHCHECK = CInt(19)
        SWITCH_VIEW = CInt(20)
        REPORTS = CInt(21)
        ''' <summary>
        ''' An alias shares its target's value, so converting one of these values to text may give
        ''' either name.
        ''' </summary>
        GUARD = VISITOR
        EDIT_INFO = ADD_EDIT_INFO
        ENROLL_EDUCATION = EDUCATION_ENROLL
    End Enum

    Public Enum READER_CARD_MODE
        CARD_ONLY = 0
        CARD_AND_PIN = 1
    End Enum


    Public Enum UpdateType
        ''' <summary>
        ''' Counting on from -1 makes CREATE 0, UPDATE 1 and DELETE 2.
        ''' </summary>
        UNKNOWN = -1
        CREATE
        UPDATE
        DELETE
    End Enum

    Public Enum ACTIVITY_RESULT
        ''' <summary>
        ''' Values run upward from -2. The two connection failures are negative, SUCCESS is 0, and
        ''' DATA_ERROR through NOT_IMPLEMENTED are 1 to 4, so the sign alone separates connection
        ''' failures from the other outcomes.
        ''' </summary>
        DATABASE_CONNECTION_ERROR = -2
        CONNECTION_ERROR
        SUCCESS
        DATA_ERROR
        OTHER_ERROR
        DEFERRED
        NOT_IMPLEMENTED
    End Enum

    Public Enum ApplicationDataTypes
        ''' <summary>
        ''' ActivityFormFieldData is 0 and each member adds one, so UDFData is 56 and
        ''' ReaderLocationData is 71. The members after ZoneData break the alphabetical order, and
        ''' sorting the list would renumber them.
        ''' </summary>
        Unknown = -1
        ActivityFormFieldData
        AlarmData
        AlarmNotificationData
        AlarmTargetData
        AlertsMusterActivityData
        BadgeActivityData
        BadgeData
        BadgeInvalidStatusesData
        BadgeLayoutData
        BadgePrinterData
        BadgeTypeData
        CompanyData
        ClientSettingsData
        DMSyncData
        DoorData
        EventActivityData
        EventData
        EventsCompaniesData
        EventsGroupsData
        EventsUsersData
        EventsZonesData
        FingerprintData
        FreedomMemoryData
        GroupData
        GroupHolidayData
        GroupReaderData
        GroupUserData
        GroupVehicleData
        GroupZoneData
        LDAPConfigData
        OAuthConfigData
        LoginData
        LoginsNTIDsData
        MapData
        MusterActivityData
        MusterData
        MapViewData
        MapViewObjectData
        MapViewSummaryData
        MusterSiteData
        MusterSitesReaderData
        MusterSitesMonitoredZonesData
        MusterSitesMusterToZonesData
        PartitionData
        PictureData
        PictureEmebddingData
        PreRegistrationData
        ReaderData
        ReaderProfileData
        ReaderStatusData
        RegistrationSessionData
        RoleData
        TimezoneData
        TimezoneIntervalData
        TimezoneDateData
        TimezonesUserData
        UDFData
        UserData
        UserLastZoneData
        UserProfileData
        UsersUDFsData
        UserVehicleTypeData
        UserZoneData
        ValidationMessageData
        VehicleData
        VehicleTypeData
        VisitorData
        WatchListData
        ZoneData
        HolidayData
        RFIDReaderData
        ReaderLocationData
        ''' <summary>The name the client uses for UDFData.</summary>
        UDF = UDFData
    End Enum

    Public Enum ActivityType
        BADGE_ACTIVITY
        MUSTER_ACTIVITY
        VERIFY_ACTIVITY
        ALARM_ACTIVITY
        ''' <summary>
        ''' The first four kinds are 0 to 3. USER_UPDATE restarts the count at 10, so BADGE_UPDATE
        ''' through PICTURE_UPDATE are 11 to 13, and 4 to 9 are unused.
        ''' </summary>
        USER_UPDATE = 10
        BADGE_UPDATE
        GROUP_USER_UPDATE
        PICTURE_UPDATE
    End Enum

    Public Enum SyncType
        ''' <summary>
        ''' Implicit values start at 0, so FULL_SYNC is 3 and PUSH_ACTIVITY_SYNC is 5.
        ''' </summary>
        CUSTOM_SYNC
        PARTIAL_SYNC
        OCCUPANCY_SYNC
        FULL_SYNC
        PULL_ACTIVITY_SYNC
        PUSH_ACTIVITY_SYNC
    End Enum

End Module
