' Defines ERROR_STATES, from NONE through network outages to ACTIVE and READER_DISCONNECTED.
Partial Public Module modSharedRFIDEnums
    Public Enum ERROR_STATES
        NONE
        SHORT_NETWORK_OUTAGE
        LONG_NETWORK_OUTAGE
        CANT_FIND_FAMILIAR
        ACTIVE
        READER_DISCONNECTED
    End Enum
End Module
