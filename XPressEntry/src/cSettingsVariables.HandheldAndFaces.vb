Imports Ralvaria.Utilities.Cryptography

Partial Public Class cSettingsVariables
    Public Property AES256ZipPassword As Boolean
        Get
            ' Reading a setting has no side effects; only assignment goes through SetChanged.
            Return _AES256ZipPassword
        End Get
        Set(value As Boolean)
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' SetChanged must run before the field is overwritten so that it receives the new
            ' value and the still-unchanged old one. If the assignment moved above this call, both
            ' arguments would always be equal.
            SetChanged(sPropName, value, _AES256ZipPassword)
            _AES256ZipPassword = value
        End Set
    End Property

    Public Property HTTPCacheAgeLimit As Integer
        Get
            Return _HTTPCacheAgeLimit
        End Get
        Set(value As Integer)
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' No range check is made here. Zero, negative or very large Integers are passed to
            ' SetChanged and stored exactly as given.
            SetChanged(sPropName, value, _HTTPCacheAgeLimit)
            _HTTPCacheAgeLimit = value
        End Set
    End Property

    Public Property ProcessBadgeActivityPairing As Boolean
        Get
            Return _ProcessBadgeActivityPairing
        End Get
        Set(value As Boolean)
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _ProcessBadgeActivityPairing)
            _ProcessBadgeActivityPairing = value
        End Set
    End Property

    Public Property RequireSHA256Credentials As Boolean
        Get
            Return _RequireSHA256Credentials
        End Get
        Set(value As Boolean)
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' Assigning the value the property already holds still calls SetChanged, with equal
            ' new and old arguments. Any skipping of no-op changes is up to SetChanged.
            SetChanged(sPropName, value, _RequireSHA256Credentials)
            _RequireSHA256Credentials = value
        End Set
    End Property

    Public Property ValidateData As Boolean
        Get
            Return _ValidateData
        End Get
        Set(value As Boolean)
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _ValidateData)
            _ValidateData = value
        End Set
    End Property

    '#1152 - For GK elevators only
    Public Property QueueReaderUpdatesForHandheldStatus As Boolean
        Get
            Return _QueueReaderUpdatesForHandheldStatus
        End Get
        Set(value As Boolean)
            ' The name reported to SetChanged comes from this property's setter, so the note above
            ' has no effect on what gets tracked.
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _QueueReaderUpdatesForHandheldStatus)
            _QueueReaderUpdatesForHandheldStatus = value
        End Set
    End Property

    Public Property BShowDoorExternalData2 As Boolean
        Get
            Return _BShowDoorExternalData2
        End Get
        Set(value As Boolean)
            ' Boolean settings follow the same order: compute the name once, report the change,
            ' then store the value.
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _BShowDoorExternalData2)
            _BShowDoorExternalData2 = value
        End Set
    End Property

    Public Property BDisableUserOccupancy As Boolean
        Get
            Return _BDisableUserOccupancy
        End Get
        Set(value As Boolean)
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _BDisableUserOccupancy)
            _BDisableUserOccupancy = value
        End Set
    End Property

    Public Property BEnableUserAccessCountReset As Boolean
        Get
            Return _BEnableUserAccessCountReset
        End Get
        Set(value As Boolean)
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _BEnableUserAccessCountReset)
            _BEnableUserAccessCountReset = value
        End Set
    End Property

    Public Property IUserAccessCountResetTimer As Integer
        Get
            Return _IUserAccessCountResetTime
        End Get
        Set(value As Integer)
            ' The reported name comes from the setter of IUserAccessCountResetTimer, while the
            ' value is kept in _IUserAccessCountResetTime. Renaming the property changes the name
            ' SetChanged receives; renaming the field does not.
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _IUserAccessCountResetTime)
            _IUserAccessCountResetTime = value
        End Set
    End Property

    Public Property BShowFreedomReaderForm As Boolean
        Get
            Return _BShowFreedomReaderForm
        End Get
        Set(value As Boolean)
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _BShowFreedomReaderForm)
            _BShowFreedomReaderForm = value
        End Set
    End Property

    'Vehicles
    Public Property BEnableVehicles As Boolean
        Get
            Return _BEnableVehicles
        End Get
        Set(value As Boolean)
            ' Turning vehicles on or off here only records and stores the flag. Nothing in this
            ' accessor reacts to the new state.
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _BEnableVehicles)
            _BEnableVehicles = value
        End Set
    End Property

    Public Property IHandheldOfflineHours As Integer
        Get
            Return _IHandheldOfflineHours
        End Get
        Set(value As Integer)
            ' The hour count is stored without limits, so 0 or a negative number is kept as is.
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _IHandheldOfflineHours)
            _IHandheldOfflineHours = value
        End Set
    End Property

    Public Property SHandheldOfflineCheckInterval As String
        Get
            Return _SHandheldOfflineCheckInterval
        End Get
        Set(value As String)
            ' Interval settings are kept as raw String text. Nothing here parses them, so empty,
            ' Nothing or malformed text is reported and stored unchanged.
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _SHandheldOfflineCheckInterval)
            _SHandheldOfflineCheckInterval = value
        End Set
    End Property

    Public Property SLDAPSyncInterval As String
        Get
            Return _SLDAPSyncInterval
        End Get
        Set(value As String)
            ' Same as the other interval strings: no format is checked when the LDAP interval is
            ' assigned.
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _SLDAPSyncInterval)
            _SLDAPSyncInterval = value
        End Set
    End Property

    Public Property SOAuthSyncInterval As String
        Get
            Return _SOAuthSyncInterval
        End Get
        Set(value As String)
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _SOAuthSyncInterval)
            _SOAuthSyncInterval = value
        End Set
    End Property

    Public Property IHandheldBatteryLowLevel As Integer
        Get
            Return _IHandheldBatteryLowLevel
        End Get
        Set(value As Integer)
            ' The low level is set independently of IHandheldBatteryCriticalLevel. Nothing here
            ' keeps critical below low, so low = 10 with critical = 20 is accepted.
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _IHandheldBatteryLowLevel)
            _IHandheldBatteryLowLevel = value
        End Set
    End Property

    Public Property IHandheldBatteryCriticalLevel As Integer
        Get
            Return _IHandheldBatteryCriticalLevel
        End Get
        Set(value As Integer)
            ' A critical level above the low level is stored without complaint, as in the example
            ' on IHandheldBatteryLowLevel.
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _IHandheldBatteryCriticalLevel)
            _IHandheldBatteryCriticalLevel = value
        End Set
    End Property

    Public Property SHandheldBatteryCheckInterval As String
        Get
            Return _SHandheldBatteryCheckInterval
        End Get
        Set(value As String)
            ' Like the other check intervals, this is free text with no validation at assignment.
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _SHandheldBatteryCheckInterval)
            _SHandheldBatteryCheckInterval = value
        End Set
    End Property

    'Added filters to Events
    Public Property BHideEventsCompaniesFilter As Boolean
        Get
            Return _BHideEventsCompaniesFilter
        End Get
        Set(value As Boolean)
            ' Each of the three event filter flags is independent. Hiding all of them at once is
            ' not prevented here.
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _BHideEventsCompaniesFilter)
            _BHideEventsCompaniesFilter = value
        End Set
    End Property

    Public Property BHideEventsUsersFilter As Boolean
        Get
            Return _BHideEventsUsersFilter
        End Get
        Set(value As Boolean)
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _BHideEventsUsersFilter)
            _BHideEventsUsersFilter = value
        End Set
    End Property

    Public Property BHideEventsGroupsFilter As Boolean
        Get
            Return _BHideEventsGroupsFilter
        End Get
        Set(value As Boolean)
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _BHideEventsGroupsFilter)
            _BHideEventsGroupsFilter = value
        End Set
    End Property

    ' For Face Recognition
    Public Property BEnableFacialRecognition As Boolean
        Get
            Return _BEnableFacialRecognition
        End Get
        Set(value As Boolean)
            ' Enabling face recognition does not check or change the face processor sizes or
            ' threshold below. Each is its own setting.
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _BEnableFacialRecognition)
            _BEnableFacialRecognition = value
        End Set
    End Property

    Public Property FaceProcessorMinWidth As Integer
        Get
            Return _FaceProcessorMinWidth
        End Get
        Set(value As Integer)
            ' Minimum width and height are stored separately with no check against each other or
            ' against zero, so width 0 with height 200 is kept.
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _FaceProcessorMinWidth)
            _FaceProcessorMinWidth = value
        End Set
    End Property

    Public Property FaceProcessorMinHeight As Integer
        Get
            Return _FaceProcessorMinHeight
        End Get
        Set(value As Integer)
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _FaceProcessorMinHeight)
            _FaceProcessorMinHeight = value
        End Set
    End Property

    Public Property FaceProcessorConfThreshold As Double
        Get
            Return _FaceProcessorConfThreshold
        End Get
        Set(value As Double)
            ' The confidence threshold is a Double stored without a range check. Values such as
            ' 1.5 or -0.2 reach SetChanged and the field as given.
            Static sPropName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sPropName, value, _FaceProcessorConfThreshold)
            _FaceProcessorConfThreshold = value
        End Set
    End Property

End Class
