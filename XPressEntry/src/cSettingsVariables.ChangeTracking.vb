' Records which settings have been changed since the list was last cleared, so a caller can read
' or save just the altered values. Each tracked property setter hands its new and old value to
' SetChanged, which stores the new value in a hashtable keyed by the property name, unless loading
' is in progress or the value did not change. SerializeHash turns that hashtable into a base-64
' string held in _sChangedSettings, and DeserializeHash rebuilds the table from it, so the change
' list can travel inside the serialized object. The backing fields are public, and assigning them
' directly skips tracking; only assignments through the properties are recorded.
Option Strict Off
Option Explicit On
Imports System.Diagnostics
Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms
Imports System.ServiceModel
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections

Partial Class cSettingsVariables
    Public Sub New()
        ' Every new instance starts with an empty change list, so SetChanged, ClearChanges and
        ' SerializeHash can use the table without a null check.
        m_htAllChangedSettings = New Collections.Hashtable
    End Sub
    ''' <summary>
    ''' Serializers that honour this attribute can build the object without running New, so the
    ''' table is recreated here. The table is always empty after deserialization, even if one was
    ''' stored; the saved changes come back only when DeserializeHash is called afterwards to
    ''' rebuild it from _sChangedSettings.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserialized>
    Private Sub OnDeserializedNewChanges(context As System.Runtime.Serialization.StreamingContext)
        m_htAllChangedSettings = New Collections.Hashtable
    End Sub
    Public ReadOnly Property AllChanged() As Collections.Hashtable
        Get
            ' Returns the live table, not a copy, so a caller that adds or removes entries changes
            ' what is tracked and what SerializeHash writes.
            Return m_htAllChangedSettings
        End Get
    End Property
    Public ReadOnly Property AllChangedValue() As String
        Get
            ' Holds the string from the last successful SerializeHash or the deserialized field,
            ' and does not reflect changes made since; call SerializeHash first to bring it up to
            ' date.
            Return _sChangedSettings
        End Get
    End Property

    ''' <summary>
    ''' Returns True and leaves sErr untouched on success; on any exception it copies the message
    ''' into sErr and returns False.
    ''' </summary>
    Public Function SerializeHash(ByRef sErr As String) As Boolean
        Dim bReturnCode As Boolean = True
        Try
            ' The string is assigned only if the conversion succeeds, so a failure leaves the
            ' previous _sChangedSettings in place.
            _sChangedSettings = Ralvaria.Utilities.modGeneral.SerializeDatatoB64(m_htAllChangedSettings)
        Catch ex As Exception
            sErr = ex.Message
            bReturnCode = False
        End Try
        Return bReturnCode
    End Function
    ''' <summary>
    ''' Replaces the whole table with the one decoded from _sChangedSettings rather than merging, so
    ''' changes tracked before the call are lost.
    ''' </summary>
    Public Function DeserializeHash(ByRef sErr As String) As Boolean
        Dim bReturnCode As Boolean = True
        Try
            ' A null or empty string is reported as a failure with its own message, and the
            ' current table is kept unchanged.
            If Not String.IsNullOrEmpty(_sChangedSettings) Then
                m_htAllChangedSettings = Ralvaria.Utilities.modGeneral.DeSerializeDataFromB64(_sChangedSettings)
            Else
                sErr = "Settings do not exist"
                bReturnCode = False
            End If


        Catch ex As Exception
            ' A decode failure also keeps the current table, because the assignment never
            ' completes.
            bReturnCode = False
            sErr = ex.Message
        End Try
        Return bReturnCode
    End Function

    ''' <summary>
    ''' Strips every occurrence of "get_" and "set_", not only a leading one; for example
    ''' "set_iRRHttpPort" becomes "iRRHttpPort". With no As clause it returns Object, which the
    ''' setters store in a String variable.
    ''' </summary>
    Private Function FixMethodName(sName As String)
        Return sName.Replace("get_", "").Replace("set_", "")
    End Function
    ''' <summary>
    ''' Keys are property names and values are the new values, so setting the same property twice
    ''' keeps only the latest value under one key.
    ''' </summary>
    Private Sub SetChanged(sKey As String, value As Object, previous_value As Object)
        'If Not Settings Form is populating then we should set the value in this list of all changed values
        ' Do not set if in process of loading...
        If Not m_bloading Then
            ' With Option Strict Off this is a late-bound comparison, so Boolean, Integer and
            ' String values all pass through the same Object parameters. Only the immediately
            ' previous value is checked: setting iRRHttpPort from 80 to 8080 records 8080, and
            ' setting it back to 80 records 80; the entry stays.
            If value <> previous_value Then
                m_htAllChangedSettings(sKey) = value
            End If
        End If
    End Sub
    Public Sub ClearChanges()
        ' Clears the table in place, so any reference already obtained from AllChanged or
        ' GetChangedSettings sees it empty too.
        m_htAllChangedSettings.Clear()
    End Sub
    Public Function GetChangedSettings() As Collections.Hashtable
        ' Returns the same reference as AllChanged.
        Return m_htAllChangedSettings
    End Function

    Public Property BAllowEditingExternalData As Boolean
        Get
            Return _bAllowEditingExternalData
        End Get
        Set(value As Boolean)
            Static sSetting As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' SetChanged must run before the field is assigned; if the order were reversed the old
            ' and new values would always be equal and nothing would ever be recorded.
            SetChanged(sSetting, value, _bAllowEditingExternalData)
            _bAllowEditingExternalData = value
        End Set
    End Property
    Public Property SDatabaseName As String
        Get
            Return _sDatabaseName
        End Get
        Set(value As String)
            ' Key derived here is "SDatabaseName", matching the property name with its casing,
            ' which is how readers of the change table look it up.
            Static sSetting As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sSetting, value, _sDatabaseName)
            _sDatabaseName = value
        End Set
    End Property
    Public Property sWebPath As String
        Get
            Return _sWebPath
        End Get
        Set(value As String)
            Static sSetting As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sSetting, value, _sWebPath)
            _sWebPath = value
        End Set
    End Property
    Public Property bRRAllowHttp As Boolean
        Get
            Return _bRRAllowHttp
        End Get
        Set(value As Boolean)
            Static sSetting As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sSetting, value, _bRRAllowHttp)
            _bRRAllowHttp = value
        End Set
    End Property
    Public Property bRRRedirect As Boolean
        Get
            Return _bRRRedirect
        End Get
        Set(value As Boolean)
            Static sSetting As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sSetting, value, _bRRRedirect)
            _bRRRedirect = value
        End Set
    End Property
    Public Property iRRHttpPort As Integer
        Get
            Return _iRRHttpPort
        End Get
        Set(value As Integer)
            Static sSetting As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' Example: a current value of 443 and a new value of 443 records nothing; a new value
            ' of 8443 stores 8443 under "iRRHttpPort".
            SetChanged(sSetting, value, _iRRHttpPort)
            _iRRHttpPort = value
        End Set
    End Property
    Public Property bRRUseHttps As Boolean
        Get
            Return _bRRUseHttps
        End Get
        Set(value As Boolean)
            Static sSetting As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sSetting, value, _bRRUseHttps)
            _bRRUseHttps = value
        End Set
    End Property
    Public Property iRRHttpsPort As Integer
        Get
            Return _iRRHttpsPort
        End Get
        Set(value As Integer)
            Static sSetting As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sSetting, value, _iRRHttpsPort)
            _iRRHttpsPort = value
        End Set
    End Property
    Public Property iRRInternalPort As Integer
        Get
            Return _iRRInternalPort
        End Get
        Set(value As Integer)
            Static sSetting As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sSetting, value, _iRRInternalPort)
            _iRRInternalPort = value
        End Set
    End Property
    Public Property sRRCertificatePath As String
        Get
            Return _sRRCertificatePath
        End Get
        Set(value As String)
            Static sSetting As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sSetting, value, _sRRCertificatePath)
            _sRRCertificatePath = value
        End Set
    End Property
    Public Property sRRCertificateKeyPath As String
        Get
            Return _sRRCertificateKeyPath
        End Get
        Set(value As String)
            Static sSetting As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sSetting, value, _sRRCertificateKeyPath)
            _sRRCertificateKeyPath = value
        End Set
    End Property
    Public Property sRRLogPath As String
        Get
            Return _sRRLogPath
        End Get
        Set(value As String)
            Static sSetting As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sSetting, value, _sRRLogPath)
            _sRRLogPath = value
        End Set
    End Property
    Public Property sRRLogLevel As String
        Get
            Return _sRRLogLevel
        End Get
        Set(value As String)
            Static sSetting As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sSetting, value, _sRRLogLevel)
            _sRRLogLevel = value
        End Set
    End Property
    Public Property IDBVersion As Integer
        Get
            Return _iDBVersion
        End Get
        Set(value As Integer)
            Static sSetting As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' Recorded the same way as any other setting, so a database version change appears in
            ' the change table alongside user-edited options.
            SetChanged(sSetting, value, _iDBVersion)
            _iDBVersion = value
        End Set
    End Property
    Public Property WiegandFormatData As String
        Get
            Return _wiegandFormatData
        End Get
        Set(value As String)
            Static sSetting As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' The key is "WiegandFormatData"; the default of the backing field is not itself
            ' recorded, only later assignments that differ from it.
            SetChanged(sSetting, value, _wiegandFormatData)
            _wiegandFormatData = value
        End Set
    End Property
    Public Property ProcessAlphaNumericalBadge As Boolean
        Get
            Return _processAlphaNumericalBadge
        End Get
        Set(value As Boolean)
            Static sSetting As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sSetting, value, _processAlphaNumericalBadge)
            _processAlphaNumericalBadge = value
        End Set
    End Property
    Public Property AutoPrintOnEnroll As Boolean
        Get
            Return _autoPrintOnEnroll
        End Get
        Set(value As Boolean)
            Static sSetting As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sSetting, value, _autoPrintOnEnroll)
            _autoPrintOnEnroll = value
        End Set
    End Property
    Public Property AutoGenerateOff As Boolean
        Get
            Return _autoGenerateOff
        End Get
        Set(value As Boolean)
            Static sSetting As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sSetting, value, _autoGenerateOff)
            _autoGenerateOff = value
        End Set
    End Property
    Public Property AutoIncrementBadge As Boolean
        Get
            Return _autoIncrementBadge
        End Get
        Set(value As Boolean)
            ' The same pattern closes the tracked properties; a new tracked setting needs a
            ' backing field, this setter shape, and SetChanged called before the assignment.
            Static sSetting As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sSetting, value, _autoIncrementBadge)
            _autoIncrementBadge = value
        End Set
    End Property

    ''' <summary>
    ''' While True, SetChanged ignores every assignment, so values loaded into the properties are
    ''' not counted as user changes.
    ''' </summary>
    Dim m_bloading As Boolean = False

    ''' <summary>
    ''' Stores the base-64 form of the change table and is the only part of the change list that
    ''' survives deserialization unaided.
    ''' </summary>
    Public _sChangedSettings As String = ""
    ''' <summary>
    ''' Writing any of these public fields directly changes the setting without adding it to the
    ''' change table.
    ''' </summary>
    Public _bAllowEditingExternalData As Boolean = False
    Public _wiegandFormatData As String = "a"
    Public _xPressEntryServerPort As Integer = 30000
    Public _xPressEntryServerSSLPort As Integer = 30001
    Public _webSocketPort As Integer = 30002
    Public _WebSocketPushInterval As Integer = 5000
    Public _SSLCertThumbprint As String = ""
    Public _WebSocketSSL As Boolean = False
    Public _sSLEnabled As Boolean = False
    Public _allowHTTPWhileSSL As Boolean = False
    Public _UseLegacyHTTPServer As Boolean = True
    Public _webOccupancyPort As Integer = 30006
    Public _userFieldsNotToSync As String = ""
    Public _limit As Integer = 2500
    Public _iPagination As Integer = 1000
    Public _lastXPEActivity As String = ""
    Public _syncDataManagerActivities As Boolean = False
    Public _updateUserCurrentZoneOnVerify As Boolean = True
    Public _exitUserAfterTime As Decimal = 0.0
    Public _autoExitWithoutBadgeActivity As Boolean = False
    Public _autoExitBadgeTypeIDs As String = ""
    Public _exitUserIfInvalidScan As Boolean = False
    Public _exitUserTimeForInvalidScan As Decimal = 0.0
    Public _mainAppFunction As String = "Entry / Exit"
    Public _requireAdminToAddEdit As Boolean = True
    Public _oDSServer As String = ""
    Public _oDSServerPort As Integer = -1
    Public _oDSUser As String = ""
    Public _oDSPass As String = ""
    Public _oDSHost As String = ""
    Public _nCDoor As String = ""
    Public _nCUser As String = ""
    Public _nCZone As String = ""
    Public _nCCompany As String = "Company"
    Public _nCPluralDoor As String = ""
    Public _nCPluralUser As String = ""
    Public _nCPluralZone As String = ""
    Public _nCPluralCompanies As String = "Companies"
    Public _nCFirstName As String = ""
    Public _nCLastName As String = ""
    Public _createEmergencyUserAtMuster As Boolean = True
    Public _employeesHash As String = ""
    Public _equipmentHash As String = ""
    Public _readersHash As String = ""
    Public _doorsHash As String = ""
    Public _highlightOccupants As Boolean = False
    Public _occupantHighlightDuration_1 As Integer = 4
    Public _occupantHighlightDuration_2 As Integer = 8
    Public _occupantHighlightDuration_3 As Integer = 12
    Public _iNotificationTypeOnMuster As Integer = -1
    Public _iNotificationTypeOnRFIDError As Integer = -1
    Public _iNotificationTypeOnDataManagerError As Integer = -1
    Public _iNotificationTypeOnPanic As Integer = -1
    Public _iNotificationTypeOnOffline As Integer = -1
    Public _iNotificationTypeOnBattery As Integer = -1
    Public _bTriggerDataManagerActivities As Boolean = True
    Public _bShowFacilityCodeInGrid As Boolean = False
    Public _bShowBadgeExternalIdInGrid As Boolean = False
    Public _bShowBadgePINInGrid As Boolean = False
    Public _bSyncUsersWithoutBadges As Boolean = True
    Public _bWatchLists As Boolean = False
    ''' <summary>
    ''' These strings are kept exactly as written; no code in this class parses or checks them.
    ''' </summary>
    Public _sMifareKeyA As String = "00"
    Public _sMifareKeyB As String = "00"
    Public _sMifareSettings As String = "00;00;00;00;00;00;00"
    Public _sMusterEmails As String = ""
    Public _sMusterReportName As String = "Past Muster"
    Public _bPrintVisitorBadgesOnCheckin As Boolean = False
    Public _iBadgePrintResolution As Integer = 1
    Public _bFillInBadBadgeScans As Boolean = True
    Public _bEnforceStrictPassword As Boolean = True
    Public _bShowDoorGPSCoordinates As Boolean = False
    Public _bShowGPSColumnsInActivityHistory As Boolean = False
    Public _iNotificationExpirationInterval As Integer = 0
    Public _iNotificationRecipientDelay As Integer = 5
    Public _iNotificationPurgeTime As Integer = 240
    Public _iNotificationMaxAge As Integer = 7
    Public _dataManagerFolder As String = ""
    Public _updatedDefaultReportLocation As String = ""
    Public _updatedDefaultReportFilesLocation As String = ""
    Public _thumbnailQuality As Integer = 50
    Public _thumbnailSize As Integer = 200
    Public _handheldSetupNumberDevices As Integer = 0
    Public _handheldSetupPrefixName As String = "Handheld "
    Public _handheldSetupAutoCreateDoors As Boolean = False
    Public _handheldSetupReaderProfileID As Integer = -1
    Public _serverHostName As String = ""
    Public _disableLessSecureRegistration As Boolean = False
    Public _showReaderMerging As Boolean = False
    Public _showIDScanOptions As Boolean = False
    Public _showReaderTimezones As Boolean = False
    Public _showRFID As Boolean = True
    Public _showTimezones As Boolean = True
    Public _showHolidays As Boolean = True
    Public _showPreRegistration As Boolean = True
    Public _showBadgeLayouts As Boolean = True
    Public _showMusterSites As Boolean = True
    Public _showMaps As Boolean = False
    Public _onlyShowUsersToNonAdmin As Boolean = False
    Public _ShowAndSortByLastReaderScan As Boolean = False
    Public _AllowStartMuster As Boolean = False
    Public _MusterUserinMusterZonesOnStart As Boolean = False
    Public _TileImageSize As Size = New Size(100, 100)
    Public _MusterTileSize As Size = New Size(250, 150)
    Public _OccupancyTileSize As Size = New Size(250, 150)
    ''' <summary>
    ''' Built from the culture current at construction time; for en-US it becomes "M/d/yyyy h:mm:ss
    ''' tt", and another culture yields a different default pattern.
    ''' </summary>
    Public _timestampDisplayFormat As String = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern & " " & CultureInfo.CurrentCulture.DateTimeFormat.LongTimePattern
    ''' <summary>
    ''' Unlike the culture-based format above, this fixed pattern gives the same text on every
    ''' machine, for example "2001-02-03 14:05:06".
    ''' </summary>
    Public _timestampDisplayFormatLong As String = "yyyy-MM-dd HH:mm:ss"
    ''' <summary>
    ''' Includes milliseconds (".fff") and uses the 24-hour clock, so it shows time of day only,
    ''' with no date part.
    ''' </summary>
    Public _timestampTimeFormat As String = "HH:mm:ss.fff"
    Public _AutoExitCheckInSeconds As Integer = 60
    Public _LetsEncryptToken As String = ""
    Public _LetsEncryptKey As String = ""
    Public _LetsEncryptDomains As String = ""
    Public _LetsEncryptEmail As String = ""
    Public _LetsEncryptAccountKey As String = ""
    Public _LetsEncryptCertRenewalPeriod As Integer = 0
    Public _ApiV2HttpPort As Integer = 8989
    Public _ApiV2HttpsPort As Integer = 8990
    Public _maxActivitySize As Integer = 100000
    Public _IncludeGUIDINDataManagerLog As Boolean = False
    Public _AES256ZipPassword As Boolean = True
    Public _HTTPCacheAgeLimit As Integer = 60
    Public _ProcessBadgeActivityPairing As Boolean = True
    Public _RequireSHA256Credentials As Boolean = False
    Public _ValidateData As Boolean = True
    Public _QueueReaderUpdatesForHandheldStatus As Boolean = True
    Public _BShowDoorExternalData2 As Boolean = False
    Public _BDisableUserOccupancy As Boolean = False
    Public _BEnableUserAccessCountReset As Boolean = False
    Public _IUserAccessCountResetTime As Integer = 0
    Public _BShowFreedomReaderForm As Boolean = False
    Public _BEnableVehicles As Boolean = False
    Public _BEnableGenderField As Boolean = False
    Public _IHandheldOfflineHours As Integer = 0
    Public _SHandheldOfflineCheckInterval As String = ""
    Public _SLDAPSyncInterval As String = ""
    Public _SOAuthSyncInterval As String = ""
    Public _IHandheldBatteryLowLevel As Integer = 0
    Public _IHandheldBatteryCriticalLevel As Integer = 0
    Public _SHandheldBatteryCheckInterval As String = ""
    Public _BHideEventsCompaniesFilter As Boolean = False
    Public _BHideEventsGroupsFilter As Boolean = False
    Public _BHideEventsUsersFilter As Boolean = False
    Public _BEnableFacialRecognition As Boolean = False
    Public _FaceProcessorMinWidth As Integer = 500
    Public _FaceProcessorMinHeight As Integer = 500
    ''' <summary>
    ''' Stored as a Double between the integer size limits; this class applies no range checks to
    ''' these face processing values.
    ''' </summary>
    Public _FaceProcessorConfThreshold As Double = 0.5
    Public _FaceProcessorBatchSize As Integer = 100
    Public _FaceProcessorMaxRetries As Integer = 3
    ''' <summary>
    ''' Evaluated by calling the helper whenever a new instance is constructed, not read from a
    ''' constant, so its value depends on the machine and account the code runs under.
    ''' </summary>
    Public _IncidentMediaPath As String = Ralvaria.Utilities.modGeneral.GetAndCreateAppDataPath(True)
    Public _BEnableCacheDebugging As Boolean = False
    Public _BEnableRunChecksums As Boolean = False
    Public _BEnableResponseCountLogging As Boolean = False
End Class
