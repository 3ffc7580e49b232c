' Exposes a group of settings as properties, where each getter only returns its backing field and
' each setter follows the same three steps. First the setter obtains its own reflected name once,
' then passes that name with the incoming value and the field's current value to SetChanged, and
' only then stores the new value. Because the call comes before the assignment, SetChanged is
' always handed the old and new value together. Getters never call SetChanged, so reads have no
' side effects here. No setter validates, clamps or rejects its input, so every value reaches the
' field exactly as passed.
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Reflection

Partial Public Class cSettingsVariables

    Property BRFIDRequireActivityFromEntryAndExit() As Boolean
        Get
            Return _bRFIDRequireActivityFromEntryAndExit
        End Get
        Set(ByVal value As Boolean)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            ' This runs before the field is overwritten so that its third argument still holds the
            ' previous value. Moving the assignment above it would pass the new value in both
            ' positions. Setting the same value again still reaches SetChanged, because no
            ' equality check is made here.
            SetChanged(method, value, _bRFIDRequireActivityFromEntryAndExit)
            _bRFIDRequireActivityFromEntryAndExit = value
        End Set
    End Property

    Property BRFIDDebug() As Boolean
        Get
            Return _bRFIDDebug
        End Get
        Set(ByVal value As Boolean)
            ' Each setter has its own Static name variable built from reflection rather than a
            ' string literal. A setter copied to add a new property therefore reports its own name
            ' without any string to edit.
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _bRFIDDebug)
            _bRFIDDebug = value
        End Set
    End Property

    Property BRFIDEnableWiegandBadgeConversion() As Boolean
        Get
            Return _bRFIDEnableWiegandBadgeConversion
        End Get
        Set(ByVal value As Boolean)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _bRFIDEnableWiegandBadgeConversion)
            _bRFIDEnableWiegandBadgeConversion = value
        End Set
    End Property

    Property BDisplayTimeSinceLastSeenTimeStamp() As Boolean
        Get
            Return _bDisplayTimeSinceLastSeenTimeStamp
        End Get
        Set(ByVal value As Boolean)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _bDisplayTimeSinceLastSeenTimeStamp)
            _bDisplayTimeSinceLastSeenTimeStamp = value
        End Set
    End Property

    Property BEnableServerVersionCache() As Boolean
        Get
            Return _bEnableServerVersionCache
        End Get
        Set(ByVal value As Boolean)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _bEnableServerVersionCache)
            _bEnableServerVersionCache = value
        End Set
    End Property

    Property BShowFacilityCodeInGrid() As Boolean
        Get
            Return _bShowFacilityCodeInGrid
        End Get
        Set(ByVal value As Boolean)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _bShowFacilityCodeInGrid)
            _bShowFacilityCodeInGrid = value
        End Set
    End Property

    Property BShowBadgeExternalIdInGrid() As Boolean
        Get
            Return _bShowBadgeExternalIdInGrid
        End Get
        Set(ByVal value As Boolean)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _bShowBadgeExternalIdInGrid)
            _bShowBadgeExternalIdInGrid = value
        End Set
    End Property

    Property BShowBadgePINInGrid() As Boolean
        Get
            Return _bShowBadgePINInGrid
        End Get
        Set(ByVal value As Boolean)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _bShowBadgePINInGrid)
            _bShowBadgePINInGrid = value
        End Set
    End Property

    Property BSyncUsersWithoutBadges() As Boolean
        Get
            Return _bSyncUsersWithoutBadges
        End Get
        Set(ByVal value As Boolean)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _bSyncUsersWithoutBadges)
            _bSyncUsersWithoutBadges = value
        End Set
    End Property

    Property BWatchLists() As Boolean
        Get
            Return _bWatchLists
        End Get
        Set(ByVal value As Boolean)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _bWatchLists)
            _bWatchLists = value
        End Set
    End Property

    ''' <summary>
    ''' The setter accepts any Integer, including negative values. A number outside the range a
    ''' consumer expects is stored and passed to SetChanged unchanged.
    ''' </summary>
    Property ServiceCertStoreName() As Integer
        Get
            Return _serviceCertStoreName
        End Get
        Set(ByVal value As Integer)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _serviceCertStoreName)
            _serviceCertStoreName = value
        End Set
    End Property

    Property ServiceCertStoreLocation() As Integer
        Get
            Return _serviceCertStoreLocation
        End Get
        Set(ByVal value As Integer)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _serviceCertStoreLocation)
            _serviceCertStoreLocation = value
        End Set
    End Property

    Property ServiceCertX509FindType() As Integer
        Get
            Return _serviceCertX509FindType
        End Get
        Set(ByVal value As Integer)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _serviceCertX509FindType)
            _serviceCertX509FindType = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing and the empty string are both stored as given, and the getter returns exactly what
    ''' was last assigned.
    ''' </summary>
    Property ServiceCertFindValue() As String
        Get
            Return _serviceCertFindValue
        End Get
        Set(ByVal value As String)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _serviceCertFindValue)
            _serviceCertFindValue = value
        End Set
    End Property

    ''' <summary>
    ''' This property and IInterpretRawBadgeSeconds are linked only by name. Neither setter reads or
    ''' adjusts the other, so turning this flag on while the seconds value is zero is accepted.
    ''' </summary>
    Property BInterpretRawBadgeEnabled() As Boolean
        Get
            Return _bInterpretRawBadgeEnabled
        End Get
        Set(ByVal value As Boolean)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _bInterpretRawBadgeEnabled)
            _bInterpretRawBadgeEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Zero and negative numbers are stored without a check, so code that reads this value cannot
    ''' assume it is positive.
    ''' </summary>
    Property IInterpretRawBadgeSeconds() As Integer
        Get
            Return _iInterpretRawBadgeSeconds
        End Get
        Set(ByVal value As Integer)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _iInterpretRawBadgeSeconds)
            _iInterpretRawBadgeSeconds = value
        End Set
    End Property

    ''' <summary>
    ''' The key is held as unparsed text, and neither its length nor its character format is checked
    ''' by this setter.
    ''' </summary>
    Property SMifareKeyA() As String
        Get
            Return _sMifareKeyA
        End Get
        Set(ByVal value As String)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _sMifareKeyA)
            _sMifareKeyA = value
        End Set
    End Property

    ''' <summary>
    ''' This key is stored independently of SMifareKeyA. Assigning one never changes the other, and
    ''' each change is reported to SetChanged on its own.
    ''' </summary>
    Property SMifareKeyB() As String
        Get
            Return _sMifareKeyB
        End Get
        Set(ByVal value As String)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _sMifareKeyB)
            _sMifareKeyB = value
        End Set
    End Property

    Property SMifareSettings() As String
        Get
            Return _sMifareSettings
        End Get
        Set(ByVal value As String)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _sMifareSettings)
            _sMifareSettings = value
        End Set
    End Property

    ''' <summary>
    ''' The value is kept as a single String, and no splitting or checking of its contents happens
    ''' in this accessor. It is also stored apart from BEnableMusterEmails, so either one can change
    ''' without the other.
    ''' </summary>
    Property SMusterEmails() As String
        Get
            Return _sMusterEmails
        End Get
        Set(ByVal value As String)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _sMusterEmails)
            _sMusterEmails = value
        End Set
    End Property

    Property BEnableMusterEmails() As Boolean
        Get
            Return _bEnableMusterEmails
        End Get
        Set(ByVal value As Boolean)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _bEnableMusterEmails)
            _bEnableMusterEmails = value
        End Set
    End Property

    Property SMusterReportName() As String
        Get
            Return _sMusterReportName
        End Get
        Set(ByVal value As String)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _sMusterReportName)
            _sMusterReportName = value
        End Set
    End Property

    Property BPrintVisitorBadgesOnCheckin() As Boolean
        Get
            Return _bPrintVisitorBadgesOnCheckin
        End Get
        Set(ByVal value As Boolean)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _bPrintVisitorBadgesOnCheckin)
            _bPrintVisitorBadgesOnCheckin = value
        End Set
    End Property

    ''' <summary>
    ''' Any Integer is accepted, and no minimum is enforced here. Zero is therefore stored as
    ''' readily as a usable resolution.
    ''' </summary>
    Property IBadgePrintResolution() As Integer
        Get
            Return _iBadgePrintResolution
        End Get
        Set(ByVal value As Integer)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _iBadgePrintResolution)
            _iBadgePrintResolution = value
        End Set
    End Property

    Property BFillInBadBadgeScans() As Boolean
        Get
            Return _bFillInBadBadgeScans
        End Get
        Set(ByVal value As Boolean)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _bFillInBadBadgeScans)
            _bFillInBadBadgeScans = value
        End Set
    End Property

    ''' <summary>
    ''' Only the flag itself is held here, and this property applies no password rule of its own. A
    ''' change is reported through SetChanged like every other setting in this part of the class.
    ''' </summary>
    Property BEnforceStrictPassword() As Boolean
        Get
            Return _bEnforceStrictPassword
        End Get
        Set(ByVal value As Boolean)
            Static method As String = FixMethodName(MethodBase.GetCurrentMethod().Name)
            SetChanged(method, value, _bEnforceStrictPassword)
            _bEnforceStrictPassword = value
        End Set
    End Property

End Class
