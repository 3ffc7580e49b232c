Imports Ralvaria.Utilities
Imports System.ServiceModel

Partial Public Class cSettingsVariables

    ''' <summary>
    ''' Every setter in this file follows the same pattern. It resolves its own property name once,
    ''' reports the new and old value to SetChanged, then stores the value. New settings should keep
    ''' that order.
    ''' </summary>
    Public Property ShowHolidays As Boolean
        Get
            ' Getters substitute no default and raise nothing, so reading a setting never reaches
            ' SetChanged.
            Return _showHolidays
        End Get
        Set(value As Boolean)
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' SetChanged is called before the assignment, while the field still holds the previous
            ' value. Moving it below the next line would pass the new value twice. It is also
            ' called when the value equals the stored one.
            SetChanged(propertyName, value, _showHolidays)
            ' The field is only written after SetChanged returns. If SetChanged throws, the
            ' setting keeps its old value.
            _showHolidays = value
        End Set
    End Property

    Public Property ShowPreRegistration As Boolean
        Get
            Return _showPreRegistration
        End Get
        Set(value As Boolean)
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' Setting ShowPreRegistration to True while it holds False calls SetChanged with the
            ' name, True, then False, and the field becomes True afterwards.
            SetChanged(propertyName, value, _showPreRegistration)
            _showPreRegistration = value
        End Set
    End Property

    ''' <summary>
    ''' The Show flags are independent fields, and setting one never changes or reports another.
    ''' </summary>
    Public Property ShowBadgeLayouts As Boolean
        Get
            Return _showBadgeLayouts
        End Get
        Set(value As Boolean)
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(propertyName, value, _showBadgeLayouts)
            _showBadgeLayouts = value
        End Set
    End Property

    Public Property ShowMusterSites As Boolean
        Get
            Return _showMusterSites
        End Get
        Set(value As Boolean)
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(propertyName, value, _showMusterSites)
            _showMusterSites = value
        End Set
    End Property

    Public Property ShowMaps As Boolean
        Get
            Return _showMaps
        End Get
        Set(value As Boolean)
            ' The name comes from the running accessor, not from literal text, so this line can be
            ' copied unchanged into a new setter and still report the new property's own name.
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(propertyName, value, _showMaps)
            _showMaps = value
        End Set
    End Property

    ''' <summary>
    ''' Only the flag is stored here; no role of the current user is checked in this property.
    ''' </summary>
    Public Property OnlyShowUsersToNonAdmin As Boolean
        Get
            Return _onlyShowUsersToNonAdmin
        End Get
        Set(value As Boolean)
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(propertyName, value, _onlyShowUsersToNonAdmin)
            _onlyShowUsersToNonAdmin = value
        End Set
    End Property

    Public Property TimestampDisplayFormat As String
        Get
            Return _timestampDisplayFormat
        End Get
        Set(value As String)
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' Nothing or an empty string is accepted and passed to SetChanged like any other
            ' value. No format pattern is checked here, so a bad pattern is only found where the
            ' string is used.
            SetChanged(propertyName, value, _timestampDisplayFormat)
            _timestampDisplayFormat = value
        End Set
    End Property

    ''' <summary>
    ''' The long and short display formats are separate fields, and changing one leaves the other as
    ''' it was.
    ''' </summary>
    Public Property TimestampDisplayFormatLong As String
        Get
            Return _timestampDisplayFormatLong
        End Get
        Set(value As String)
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(propertyName, value, _timestampDisplayFormatLong)
            _timestampDisplayFormatLong = value
        End Set
    End Property

    Public Property TimestampTimeFormat As String
        Get
            Return _timestampTimeFormat
        End Get
        Set(value As String)
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(propertyName, value, _timestampTimeFormat)
            _timestampTimeFormat = value
        End Set
    End Property

    Public Property ShowAndSortByLastReaderScan As Boolean
        Get
            ' Backing field names mix leading lowercase and uppercase. Only the property name
            ' reaches SetChanged, so renaming a field changes nothing that is reported, while
            ' renaming the property changes the reported name.
            Return _ShowAndSortByLastReaderScan
        End Get
        Set(value As Boolean)
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(propertyName, value, _ShowAndSortByLastReaderScan)
            _ShowAndSortByLastReaderScan = value
        End Set
    End Property

    Public Property AllowStartMuster As Boolean
        Get
            Return _AllowStartMuster
        End Get
        Set(value As Boolean)
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' No link to MusterUsersInMusterZonesOnStart is enforced here; either flag can be set
            ' while the other is False.
            SetChanged(propertyName, value, _AllowStartMuster)
            _AllowStartMuster = value
        End Set
    End Property

    ''' <summary>
    ''' SetChanged receives the property name MusterUsersInMusterZonesOnStart, not the differently
    ''' spelled backing field name.
    ''' </summary>
    Public Property MusterUsersInMusterZonesOnStart As Boolean
        Get
            Return _MusterUserinMusterZonesOnStart
        End Get
        Set(value As Boolean)
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(propertyName, value, _MusterUserinMusterZonesOnStart)
            _MusterUserinMusterZonesOnStart = value
        End Set
    End Property

    ''' <summary>
    ''' Size is a structure, so the getter returns a copy. To record a change, callers must assign a
    ''' whole new Size to this property. Editing Width or Height on a copy neither changes the
    ''' setting nor reaches SetChanged.
    ''' </summary>
    Public Property TileImageSize As Size
        Get
            Return _TileImageSize
        End Get
        Set(value As Size)
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' Assigning New Size(64, 64) while the stored size is 48 by 48 calls SetChanged with
            ' the name, the 64 by 64 value, then the 48 by 48 value, before the field is replaced.
            SetChanged(propertyName, value, _TileImageSize)
            _TileImageSize = value
        End Set
    End Property

    Public Property MusterTileSize As Size
        Get
            Return _MusterTileSize
        End Get
        Set(value As Size)
            ' Width and Height are taken as given, so a zero or negative dimension is stored and
            ' reported unchanged.
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(propertyName, value, _MusterTileSize)
            _MusterTileSize = value
        End Set
    End Property

    Public Property OccupancyTileSize As Size
        Get
            Return _OccupancyTileSize
        End Get
        Set(value As Size)
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(propertyName, value, _OccupancyTileSize)
            _OccupancyTileSize = value
        End Set
    End Property

    ''' <summary>
    ''' Integer settings are stored and reported exactly as given, including zero or negative
    ''' values. This setter applies no range.
    ''' </summary>
    Public Property AutoExitCheckInSeconds As Integer
        Get
            Return _AutoExitCheckInSeconds
        End Get
        Set(value As Integer)
            ' The number is stored as a plain count; no conversion to another unit or to a
            ' TimeSpan happens in this setter.
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(propertyName, value, _AutoExitCheckInSeconds)
            _AutoExitCheckInSeconds = value
        End Set
    End Property

    Public Property LetsEncryptKey As String
        Get
            ' The getter returns the stored string reference, with no trimming or other processing
            ' applied on the way out.
            Return _LetsEncryptKey
        End Get
        Set(value As String)
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(propertyName, value, _LetsEncryptKey)
            _LetsEncryptKey = value
        End Set
    End Property

    Public Property LetsEncryptToken As String
        Get
            Return _LetsEncryptToken
        End Get
        Set(value As String)
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(propertyName, value, _LetsEncryptToken)
            _LetsEncryptToken = value
        End Set
    End Property

    Public Property LetsEncryptDomains As String
        Get
            Return _LetsEncryptDomains
        End Get
        Set(value As String)
            ' The domains are kept as one String, and no separator within it is parsed or checked
            ' here.
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(propertyName, value, _LetsEncryptDomains)
            _LetsEncryptDomains = value
        End Set
    End Property

    Public Property LetsEncryptEmail As String
        Get
            Return _LetsEncryptEmail
        End Get
        Set(value As String)
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(propertyName, value, _LetsEncryptEmail)
            _LetsEncryptEmail = value
        End Set
    End Property

    Public Property LetsEncryptAccountKey As String
        Get
            Return _LetsEncryptAccountKey
        End Get
        Set(value As String)
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(propertyName, value, _LetsEncryptAccountKey)
            _LetsEncryptAccountKey = value
        End Set
    End Property

    Public Property LetsEncryptCertRenewalPeriod As Integer
        Get
            Return _LetsEncryptCertRenewalPeriod
        End Get
        Set(value As Integer)
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' Like the other integers, the renewal period passes to SetChanged unchanged, with no
            ' unit conversion.
            SetChanged(propertyName, value, _LetsEncryptCertRenewalPeriod)
            _LetsEncryptCertRenewalPeriod = value
        End Set
    End Property

    Public Property ApiV2HttpPort As Integer
        Get
            Return _ApiV2HttpPort
        End Get
        Set(value As Integer)
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' The HTTP and HTTPS ports are separate settings, and this code does not stop both
            ' from holding the same number.
            SetChanged(propertyName, value, _ApiV2HttpPort)
            _ApiV2HttpPort = value
        End Set
    End Property

    Public Property ApiV2HttpsPort As Integer
        Get
            Return _ApiV2HttpsPort
        End Get
        Set(value As Integer)
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(propertyName, value, _ApiV2HttpsPort)
            _ApiV2HttpsPort = value
        End Set
    End Property

    Public Property MaxActivitySize As Integer
        Get
            Return _maxActivitySize
        End Get
        Set(ByVal value As Integer)
            ' ByVal here behaves the same as the implicit passing used by the other setters, so
            ' value is a copy of the caller's Integer.
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(propertyName, value, _maxActivitySize)
            _maxActivitySize = value
        End Set
    End Property

    Public Property IncludeGUIDINDataManagerLog As Boolean
        Get
            Return _IncludeGUIDINDataManagerLog
        End Get
        Set(value As Boolean)
            Static propertyName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' Like every setter in the class, this one calls SetChanged even when the assigned
            ' Boolean equals the stored one.
            SetChanged(propertyName, value, _IncludeGUIDINDataManagerLog)
            _IncludeGUIDINDataManagerLog = value
        End Set
    End Property

End Class
