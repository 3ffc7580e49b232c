Imports Ralvaria.Models
Imports Ralvaria.Models.Attributes

Partial Public Class cSettingsVariables
#Region "AutoExit"
    ''' <summary>
    ''' The getter returns the field as is, so a False here cannot tell an explicit off from a
    ''' property that was never set, since both give the Boolean default.
    ''' </summary>
    Public Property AutoExitWithoutBadgeActivity As Boolean
        Get
            Return _autoExitWithoutBadgeActivity
        End Get
        Set(value As Boolean)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            ' SetChanged must run before the field is overwritten, because its third argument is
            ' the value still held. If these two lines were swapped, the new value would be passed
            ' twice.
            SetChanged(s_Key, value, _autoExitWithoutBadgeActivity)
            _autoExitWithoutBadgeActivity = value
        End Set
    End Property

    ''' <summary>
    ''' The key comes from the property name, not the backing field, so changes are recorded as
    ''' ExitUserTimeForInvalidBadgeScan even though the field says InvalidScan. Renaming the field
    ''' is harmless; renaming the property is not.
    ''' </summary>
    Public Property ExitUserTimeForInvalidBadgeScan As Decimal
        Get
            Return _exitUserTimeForInvalidScan
        End Get
        Set(value As Decimal)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _exitUserTimeForInvalidScan)
            _exitUserTimeForInvalidScan = value
        End Set
    End Property

    ''' <summary>
    ''' This flag is stored independently of ExitUserTimeForInvalidBadgeScan, and neither setter
    ''' reads the other. Any combination, such as this flag True with a time of 0, is accepted here.
    ''' </summary>
    Public Property ExitUserIfInvalidScan As Boolean
        Get
            Return _exitUserIfInvalidScan
        End Get
        Set(value As Boolean)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _exitUserIfInvalidScan)
            _exitUserIfInvalidScan = value
        End Set
    End Property

    ''' <summary>
    ''' The IDs are held as one string rather than a list, and the setter stores it verbatim without
    ''' splitting, trimming or checking them. Nothing and an empty string are both kept as given, so
    ''' any splitting is left to the code that reads the value.
    ''' </summary>
    Public Property AutoExitBadgeTypeIDs As String
        Get
            Return _autoExitBadgeTypeIDs
        End Get
        Set(value As String)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _autoExitBadgeTypeIDs)
            _autoExitBadgeTypeIDs = value
        End Set
    End Property
#End Region

    'Admin
    Public Property MainAppFunction As String
        Get
            ' This is a free-form string with no check against a set of allowed values, so
            ' whatever the caller passes becomes the stored setting.
            Return _mainAppFunction
        End Get
        Set(value As String)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _mainAppFunction)
            _mainAppFunction = value
        End Set
    End Property

    ''' <summary>
    ''' The setter only records and stores the flag; nothing here enforces the admin requirement
    ''' when adding or editing.
    ''' </summary>
    Public Property RequireAdminToAddEdit As Boolean
        Get
            Return _requireAdminToAddEdit
        End Get
        Set(value As Boolean)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _requireAdminToAddEdit)
            _requireAdminToAddEdit = value
        End Set
    End Property

    'Database
#Region "ODS Connection"
    ''' <summary>
    ''' The ODS connection values are independent properties, so changing server and port takes two
    ''' sets and two SetChanged calls. Between those calls, the settings hold the new server beside
    ''' the old port.
    ''' </summary>
    Public Property ODSServer As String
        Get
            Return _oDSServer
        End Get
        Set(value As String)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _oDSServer)
            _oDSServer = value
        End Set
    End Property

    ''' <summary>
    ''' The port is a plain Integer with no range check, so 0, negative numbers or values above
    ''' 65535 are stored and handed to SetChanged unchanged.
    ''' </summary>
    Public Property ODSServerPort As Integer
        Get
            Return _oDSServerPort
        End Get
        Set(value As Integer)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _oDSServerPort)
            _oDSServerPort = value
        End Set
    End Property

    Public Property ODSUser As String
        Get
            Return _oDSUser
        End Get
        Set(value As String)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _oDSUser)
            _oDSUser = value
        End Set
    End Property

    ''' <summary>
    ''' The password is held and recorded through SetChanged in the same way as the other connection
    ''' settings.
    ''' </summary>
    Public Property ODSPass As String
        Get
            Return _oDSPass
        End Get
        Set(value As String)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _oDSPass)
            _oDSPass = value
        End Set
    End Property

    Public Property ODSHost As String
        Get
            Return _oDSHost
        End Get
        Set(value As String)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _oDSHost)
            _oDSHost = value
        End Set
    End Property
#End Region

    'Reader
    Public Property RequireReaderCredentials As Boolean
        Get
            ' Like the other flags, this one is stored without side effects, and the setter
            ' triggers nothing beyond SetChanged.
            Return _requireReaderCredentials
        End Get
        Set(value As Boolean)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _requireReaderCredentials)
            _requireReaderCredentials = value
        End Set
    End Property

    ''' <summary>
    ''' The badge type is an Integer with no lookup against existing badge types. An ID that matches
    ''' no type, or the 0 of an unset field, is kept as is.
    ''' </summary>
    Public Property IDefaultBadgeType As Integer
        Get
            Return _iDefaultBadgeType
        End Get
        Set(value As Integer)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _iDefaultBadgeType)
            _iDefaultBadgeType = value
        End Set
    End Property

    ''' <summary>
    ''' The singular NC names and the NCPlural ones below are separate settings with no derivation
    ''' between them. Setting NCDoor leaves NCPluralDoor unchanged, so each form must be set on its
    ''' own.
    ''' </summary>
    Public Property NCDoor As String
        Get
            Return _nCDoor
        End Get
        Set(value As String)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _nCDoor)
            _nCDoor = value
        End Set
    End Property

    Public Property NCUser As String
        Get
            Return _nCUser
        End Get
        Set(value As String)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _nCUser)
            _nCUser = value
        End Set
    End Property

    Public Property NCZone As String
        Get
            Return _nCZone
        End Get
        Set(value As String)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _nCZone)
            _nCZone = value
        End Set
    End Property

    Public Property NCCompany As String
        Get
            Return _nCCompany
        End Get
        Set(value As String)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _nCCompany)
            _nCCompany = value
        End Set
    End Property

    Public Property NCPluralDoor As String
        Get
            Return _nCPluralDoor
        End Get
        Set(value As String)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _nCPluralDoor)
            _nCPluralDoor = value
        End Set
    End Property

    Public Property NCPluralUser As String
        Get
            Return _nCPluralUser
        End Get
        Set(value As String)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _nCPluralUser)
            _nCPluralUser = value
        End Set
    End Property

    Public Property NCPluralZone As String
        Get
            Return _nCPluralZone
        End Get
        Set(value As String)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _nCPluralZone)
            _nCPluralZone = value
        End Set
    End Property

    ''' <summary>
    ''' The name ends in Companies, while the singular setting is NCCompany. Its key therefore does
    ''' not follow the NCPlural-plus-singular-suffix form of the other plural settings.
    ''' </summary>
    Public Property NCPluralCompanies As String
        Get
            Return _nCPluralCompanies
        End Get
        Set(value As String)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _nCPluralCompanies)
            _nCPluralCompanies = value
        End Set
    End Property

    ''' <summary>
    ''' The first and last name labels have no plural counterparts, unlike door, user, zone and
    ''' company.
    ''' </summary>
    Public Property NCFirstName As String
        Get
            Return _nCFirstName
        End Get
        Set(value As String)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _nCFirstName)
            _nCFirstName = value
        End Set
    End Property

    Public Property NCLastName As String
        Get
            Return _nCLastName
        End Get
        Set(value As String)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _nCLastName)
            _nCLastName = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this flag only stores it; no user is created by the setter itself.
    ''' </summary>
    Public Property CreateEmergencyUserAtMuster As Boolean
        Get
            Return _createEmergencyUserAtMuster
        End Get
        Set(value As Boolean)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _createEmergencyUserAtMuster)
            _createEmergencyUserAtMuster = value
        End Set
    End Property

#Region "UDFs"

    ''' <summary>
    ''' The attribute message marks these fields as deprecated in favour of the UDFs table. Their
    ''' setters still record changes through SetChanged like every other setting.
    ''' </summary>
    <JsonExportIgnoreAttribute("Deprecated UDF setting - use UDFs table instead")>
    Public Property UDF1 As String
        Get
            ' The getter still returns the stored value, because an attribute does not change
            ' runtime behaviour. It affects only code that looks for it, not reads through this
            ' property.
            Return _uDF1
        End Get
        Set(value As String)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _uDF1)
            _uDF1 = value
        End Set
    End Property

    ''' <summary>
    ''' Each UDF property carries its own copy of the attribute, since the one on UDF1 does not
    ''' extend to the properties after it.
    ''' </summary>
    <JsonExportIgnoreAttribute("Deprecated UDF setting - use UDFs table instead")>
    Public Property UDF2 As String
        Get
            Return _uDF2
        End Get
        Set(value As String)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _uDF2)
            _uDF2 = value
        End Set
    End Property

    ''' <summary>
    ''' The message text is passed to the attribute constructor as data and has no effect on
    ''' compiling or calling this property.
    ''' </summary>
    <JsonExportIgnoreAttribute("Deprecated UDF setting - use UDFs table instead")>
    Public Property UDF3 As String
        Get
            Return _uDF3
        End Get
        Set(value As String)
            Static s_Key As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod.Name)
            SetChanged(s_Key, value, _uDF3)
            _uDF3 = value
        End Set
    End Property

#End Region

End Class
