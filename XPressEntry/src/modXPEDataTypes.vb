''' <summary>
''' Holds shared enums for the states of the web service connection and for the settings pages.
''' Several connection-state names are aliases that resolve to the same numeric codes, and the
''' settings pages are numbered consecutively from 1.
''' </summary>
Public Module modXPEDataTypes

#Region " Enumerations "

    Public Enum CONNECTION_STATUS As Integer    'possible statuses of the web service connection
        'Client public enums ** If changes are made here, the modclassLibrary will also need to be updated **
        NOT_RUNNING = 0
        CERTIFICATE_CHECK_FAILED = 1
        INVALID_LOGIN = 2
        TOO_MANY_LOGIN_ATTEMPTS = 3
        INTERNAL_SERVER_ERROR = 4
        CONNECTION_TIMED_OUT = 5
        OTHER_ERROR = 6
        SERVICE_AVAILABLE = 7
        CONNECTED = 8
        AUTHENTICATION_REQUIRED = 9
        ' The names the client proxy and the guard client use.
        SERVICE_NOT_RUNNING = NOT_RUNNING
        NOT_AVAILABLE = NOT_RUNNING
        BAD_CERTIFICATE = CERTIFICATE_CHECK_FAILED
        BAD_LOGIN = INVALID_LOGIN
        FREEDOM_LOCKED_OUT = TOO_MANY_LOGIN_ATTEMPTS
        TIMEOUT = CONNECTION_TIMED_OUT
        NO_CONNECTION = OTHER_ERROR
        ALREADY_AUTHENTICATED = SERVICE_AVAILABLE
        AUTHENTICATED = CONNECTED
        SERVICE_CONNECTED = CONNECTED
        CONNECTED_TO_SERVER = CONNECTED
    End Enum


    Public Enum SETTINGS_PAGE
        'General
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

        'Servers
        SERVER
        SERVER_SERVICE_SETTINGS
        SERVER_DATABASE

        DATA_MANAGER

        'Reader Profiles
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

        ''' <summary>
        ''' The alert pages continue the sequence and take the values 27 through 29.
        ''' </summary>
        ALERT_SETTINGS_GENERAL
        ALERT_SETTINGS_EMAIL
        ALERT_SETTINGS_TWILIO

    End Enum


#End Region

End Module
