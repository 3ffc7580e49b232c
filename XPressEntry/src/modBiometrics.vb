''' <summary>
''' Declares enums for biometric template formats, numbered upward from UNKNOWN at 0, and
''' fingerprint reader kinds, where negative values mean none or several.
''' </summary>
Public Module modBiometrics

#Region " fields "

    Public Enum BIO_TEMPLATE_TYPE_INDEX
        UNKNOWN = 0
        SUPREMA_BIOENGINE_5
        SUPREMA_ANSI_378
        SUPREMA_ISO_19794_2
        SUPREMA_BIOENGINE_3
        ''' <summary> what is used on the xpress device (bioengine 5) </summary>
        SUPREMA
        MORPHO_ANSI_378
        IRIS_ID
        INCITS_378
        SUPREMA_BIOENGINE_6
    End Enum

    Public Enum FINGERPRINT_TYPE
        MULTIPLE = -2
        NONE = -1
        ''' <summary>
        ''' SUPREMA is 0 and MORPHO is 1.
        ''' </summary>
        SUPREMA
        MORPHO
    End Enum

#End Region

End Module
