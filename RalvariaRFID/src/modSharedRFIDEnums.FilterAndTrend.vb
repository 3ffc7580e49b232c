Partial Public Module modSharedRFIDEnums


    Public Enum RFID_FILTER_MODE
        FIRST_SCAN
        LAST_SCAN
        HIGHEST_RSSI
        ''' <summary>
        ''' NONE is 3 here, unlike NONE = -1 in TREND_EVALUATION_METHOD; an unset value means
        ''' FIRST_SCAN.
        ''' </summary>
        NONE
    End Enum

    Public Enum EDI_SETTINGS
        'SETTING TYPE
        TIME    'LIVE status deteriorates as configured time 
        SPAN    'LIVE status deteriorates as some % of configured time 
        ENTRY   'LIVE status deteriorates over fixed total time
    End Enum

    ''' <summary>
    ''' NONE is -1, so an unset variable of this type holds 0, which is CENTER_OF_MASS, not NONE.
    ''' </summary>
    Public Enum TREND_EVALUATION_METHOD
        ''' <summary>
        ''' No trend analysis
        ''' </summary>
        NONE = -1
        ''' <summary>
        ''' Use the highest read count for a given tag 
        ''' </summary>
        CENTER_OF_MASS
        ''' <summary>
        ''' Use the average read count for a given tag
        ''' </summary>
        SMOOTHING
        ''' <summary>
        ''' Take the highest available sequence's value for each tag
        ''' </summary>
        HIGH_SEQUENCE
    End Enum


End Module
