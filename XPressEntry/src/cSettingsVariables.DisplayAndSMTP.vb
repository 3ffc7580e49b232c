Imports System.Xml.Serialization
Partial Public Class cSettingsVariables

    ''' <summary>
    ''' Every setter below follows the same three steps. The change key comes from the property's
    ''' own name rather than a typed string, so renaming a property also changes the name handed to
    ''' SetChanged.
    ''' </summary>
    Public Property BEnqueueFreedomRequests() As Boolean
        Get
            ' The getter has no side effects and never calls SetChanged, so reads are not
            ' recorded.
            Return _bEnqueueFreedomRequests
        End Get
        Set(ByVal value As Boolean)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' SetChanged must run before the field is written. It gets the incoming value and the
            ' field's current value; swapping these two lines would pass the new value twice and
            ' lose the old one.
            SetChanged(sName, value, _bEnqueueFreedomRequests)
            ' The write is unconditional. Assigning True when the field already holds True still
            ' calls SetChanged with True and True and rewrites the field.
            _bEnqueueFreedomRequests = value
        End Set
    End Property

    Public Property BShowDeletedRecords() As Boolean
        Get
            Return _bShowDeletedRecords
        End Get
        Set(ByVal value As Boolean)
            ' The reflection call must stay in the setter body itself. Moved into a shared helper,
            ' GetCurrentMethod would report the helper's name, and every property would hand
            ' SetChanged the same key.
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' Example: with the field False, setting True calls SetChanged(sName, True, False) and
            ' then stores True.
            SetChanged(sName, value, _bShowDeletedRecords)
            _bShowDeletedRecords = value
        End Set
    End Property

    Public Property BShowExternalFlag() As Boolean
        Get
            Return _bShowExternalFlag
        End Get
        Set(ByVal value As Boolean)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' The field passed as the old value here and the field assigned on the next line must
            ' be the same one. When copying this block for a new property, changing only one of
            ' them would report one setting's old value under another setting's key.
            SetChanged(sName, value, _bShowExternalFlag)
            _bShowExternalFlag = value
        End Set
    End Property

    Public Property BShowExternalIDs() As Boolean
        Get
            Return _bShowExternalIDs
        End Get
        Set(ByVal value As Boolean)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sName, value, _bShowExternalIDs)
            _bShowExternalIDs = value
        End Set
    End Property

    Public Property BEmployeeNoUnique() As Boolean
        Get
            Return _bEmployeeNoUnique
        End Get
        Set(ByVal value As Boolean)
            ' Each property has its own Static sName, so the cached keys of different setters
            ' never mix.
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sName, value, _bEmployeeNoUnique)
            _bEmployeeNoUnique = value
        End Set
    End Property

    ''' <summary>
    ''' Any Integer is recorded and stored here, including zero and negatives; this setter enforces
    ''' no range.
    ''' </summary>
    Public Property IMaxLogAge() As Integer
        Get
            Return _iMaxLogAge
        End Get
        Set(ByVal value As Integer)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' Example: setting -5 when the field holds 30 passes -5 and 30 to SetChanged and then
            ' stores -5.
            SetChanged(sName, value, _iMaxLogAge)
            _iMaxLogAge = value
        End Set
    End Property

    Public Property IMaxLogSize() As Integer
        Get
            Return _iMaxLogSize
        End Get
        Set(ByVal value As Integer)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' The only bound is the 32-bit Integer range itself; no size is rejected here.
            SetChanged(sName, value, _iMaxLogSize)
            _iMaxLogSize = value
        End Set
    End Property

    ''' <summary>
    ''' As with the other Integer settings, the setter does not validate this value, so zero or a
    ''' negative number is stored as given.
    ''' </summary>
    Public Property ILogPurgeMinutes() As Integer
        Get
            Return _iLogPurgeMinutes
        End Get
        Set(ByVal value As Integer)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sName, value, _iLogPurgeMinutes)
            _iLogPurgeMinutes = value
        End Set
    End Property

    Public Property BAllowGUIDSwitching() As Boolean
        Get
            Return _bAllowGUIDSwitching
        End Get
        Set(ByVal value As Boolean)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' As with the other Boolean flags, SetChanged receives the new and old values even
            ' when they are equal, so any skipping of no-op changes must happen inside SetChanged.
            SetChanged(sName, value, _bAllowGUIDSwitching)
            _bAllowGUIDSwitching = value
        End Set
    End Property

    Public Property BShowBadgeTypesCRUD() As Boolean
        Get
            Return _bShowBadgeTypesCRUD
        End Get
        Set(ByVal value As Boolean)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sName, value, _bShowBadgeTypesCRUD)
            _bShowBadgeTypesCRUD = value
        End Set
    End Property

    Public Property BShowBDF1() As Boolean
        Get
            Return _bShowBDF1
        End Get
        Set(ByVal value As Boolean)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sName, value, _bShowBDF1)
            _bShowBDF1 = value
        End Set
    End Property

    Public Property BShowBDF2() As Boolean
        Get
            Return _bShowBDF2
        End Get
        Set(ByVal value As Boolean)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sName, value, _bShowBDF2)
            _bShowBDF2 = value
        End Set
    End Property

    Public Property BShowBDF3() As Boolean
        Get
            Return _bShowBDF3
        End Get
        Set(ByVal value As Boolean)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sName, value, _bShowBDF3)
            _bShowBDF3 = value
        End Set
    End Property

    ''' <summary>
    ''' This backing field has no type prefix, but the key still comes from the property name
    ''' ShowBadgeNumbersInOccupancyAndMuster, not from the field.
    ''' </summary>
    Public Property ShowBadgeNumbersInOccupancyAndMuster() As Boolean
        Get
            Return _ShowBadgeNumbersInOccupancyAndMuster
        End Get
        Set(ByVal value As Boolean)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sName, value, _ShowBadgeNumbersInOccupancyAndMuster)
            _ShowBadgeNumbersInOccupancyAndMuster = value
        End Set
    End Property

    ''' <summary>
    ''' String settings are passed through as given, so Nothing and "" both reach SetChanged and the
    ''' field unchanged.
    ''' </summary>
    Public Property SSMTPServer() As String
        Get
            Return _sSMTPServer
        End Get
        Set(ByVal value As String)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' Because Nothing is stored as given, the getter can return Nothing. Readers of
            ' SSMTPServer must handle that as well as an empty string.
            SetChanged(sName, value, _sSMTPServer)
            _sSMTPServer = value
        End Set
    End Property

    Public Property SSMTPAccountName() As String
        Get
            Return _sSMTPAccountName
        End Get
        Set(ByVal value As String)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sName, value, _sSMTPAccountName)
            _sSMTPAccountName = value
        End Set
    End Property

    Public Property SSMTPPassword() As String
        Get
            Return _sSMTPPassword
        End Get
        Set(ByVal value As String)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sName, value, _sSMTPPassword)
            _sSMTPPassword = value
        End Set
    End Property

    ''' <summary>
    ''' The port is stored as text, so this setter does not check that it is numeric or in port
    ''' range.
    ''' </summary>
    Public Property SSMTPPort() As String
        Get
            Return _sSMTPPort
        End Get
        Set(ByVal value As String)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' A value such as "25" or "abc" is stored unchanged, so any parsing to a number has to
            ' happen where the port is read.
            SetChanged(sName, value, _sSMTPPort)
            _sSMTPPort = value
        End Set
    End Property

    Public Property SSMTPFrom() As String
        Get
            Return _sSMTPFrom
        End Get
        Set(ByVal value As String)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sName, value, _sSMTPFrom)
            _sSMTPFrom = value
        End Set
    End Property

    Public Property SSMTPAdminEmailAddress() As String
        Get
            Return _sSMTPAdminEmailAddress
        End Get
        Set(ByVal value As String)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sName, value, _sSMTPAdminEmailAddress)
            _sSMTPAdminEmailAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Method, option, SSL startup mode and protocol are plain Integers in these setters; which
    ''' numbers are valid is not checked here.
    ''' </summary>
    Public Property ISMTPAuthenticationMethod() As Integer
        Get
            Return _iSMTPAuthenticationMethod
        End Get
        Set(ByVal value As Integer)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sName, value, _iSMTPAuthenticationMethod)
            _iSMTPAuthenticationMethod = value
        End Set
    End Property

    Public Property ISMTPAuthenticationOption() As Integer
        Get
            Return _iSMTPAuthenticationOption
        End Get
        Set(ByVal value As Integer)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sName, value, _iSMTPAuthenticationOption)
            _iSMTPAuthenticationOption = value
        End Set
    End Property

    Public Property ISMTPSslStartupMode() As Integer
        Get
            Return _iSMTPSslStartupMode
        End Get
        Set(ByVal value As Integer)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            SetChanged(sName, value, _iSMTPSslStartupMode)
            _iSMTPSslStartupMode = value
        End Set
    End Property

    Public Property ISMTPSecurityProtocol() As Integer
        Get
            Return _iSMTPSecurityProtocol
        End Get
        Set(ByVal value As Integer)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' All four Integer settings share this same setter shape. Adding a check to one of
            ' them does not apply it to the others.
            SetChanged(sName, value, _iSMTPSecurityProtocol)
            _iSMTPSecurityProtocol = value
        End Set
    End Property

    Public Property STwilioAccountId() As String
        Get
            Return _sTwilioAccountId
        End Get
        Set(ByVal value As String)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' The Twilio strings follow the same String path as the SMTP settings: no trimming and
            ' no null check, and the old text goes to SetChanged before it is replaced.
            SetChanged(sName, value, _sTwilioAccountId)
            _sTwilioAccountId = value
        End Set
    End Property

    Public Property STwilioAuthentication() As String
        Get
            Return _sTwilioAuthentication
        End Get
        Set(ByVal value As String)
            Static sName As String = FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name)
            ' As with every other setter here, the key is computed on the first assignment to this
            ' instance. Only that first set pays the reflection cost.
            SetChanged(sName, value, _sTwilioAuthentication)
            _sTwilioAuthentication = value
        End Set
    End Property
End Class
