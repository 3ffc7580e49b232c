Public Module modXPressReportsEnums
    ''' <summary>The file a report is generated into.</summary>
    Public Enum OUTPUTMODES
        PDF = 0
        CSV = 1
        EXCEL = 2
    End Enum

    ''' <summary>
    ''' Where a scheduled report goes: EMAIL to report_alert_data, FTP into the folder in
    ''' report_alert_data, MULTI to every address in report_alert_data.
    ''' </summary>
    Public Enum REPORTALERTTYPE
        EMAIL = 0
        FTP = 1
        MULTI = 2
    End Enum

    Public Enum GenerationModes
        Save = 0
    End Enum
End Module
