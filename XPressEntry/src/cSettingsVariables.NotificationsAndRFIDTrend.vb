' Exposes a set of typed settings values, each kept in its own backing field and returned
' unchanged by its getter. Every setter follows the same path: it works out its own property name
' by reflection once, passes that name, the incoming value and the old value still in the field to
' SetChanged, and only then overwrites the field. The properties share no state with one another
' beyond those two helpers, so they can be set in any order. None of them checks ranges or rejects
' Nothing.
Imports System.Drawing
Imports System.ServiceModel
Imports System.Environment
Imports System.Net.Security
Imports Ralvaria.Authentication

Partial Public Class cSettingsVariables
    ' --------------------------------------------------------------
    ' Property Blocks
    ' --------------------------------------------------------------

#Region "SMS Link"
    ' TWILIO
    Public Property STwilioPhoneNumber() As String
        Get
            ' The getter returns the field exactly as stored, so a phone number set to Nothing
            ' comes back as Nothing; no default is substituted here.
            Return _sTwilioPhoneNumber
        End Get
        Set(ByVal Value As String)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            ' SetChanged runs before the assignment so that its third argument is still the old
            ' value; swapping these two lines would hand it the new value twice and lose the
            ' previous one.
            SetChanged(sPropertyName, Value, _sTwilioPhoneNumber)
            ' The field is overwritten even when the new value equals the old one; whether an
            ' equal pair counts as a change is left to SetChanged.
            _sTwilioPhoneNumber = Value
        End Set
    End Property

    Public Property STwilioDownloadScheduleTime() As String
        Get
            ' The schedule time is kept as a plain String, so no parsing or format check happens
            ' when it is assigned.
            Return _sTwilioDownloadScheduleTime
        End Get
        Set(ByVal Value As String)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            SetChanged(sPropertyName, Value, _sTwilioDownloadScheduleTime)
            _sTwilioDownloadScheduleTime = Value
        End Set
    End Property

    Public Property BTwilioEnableSMSDownload() As Boolean
        Get
            Return _bTwilioEnableSMSDownload
        End Get
        Set(ByVal Value As Boolean)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            ' Boolean settings pass their flags in the same new-then-old order; turning the option
            ' on while it is False gives SetChanged the name, True and False.
            SetChanged(sPropertyName, Value, _bTwilioEnableSMSDownload)
            _bTwilioEnableSMSDownload = Value
        End Set
    End Property

    Public Property ITwilioMusterSiteID() As Integer
        Get
            Return _iTwilioMusterSiteID
        End Get
        Set(ByVal Value As Integer)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            ' Worked example: with _iTwilioMusterSiteID holding 3, assigning 5 calls SetChanged
            ' with the fixed name, 5 and 3, and only afterwards does the field become 5.
            SetChanged(sPropertyName, Value, _iTwilioMusterSiteID)
            _iTwilioMusterSiteID = Value
        End Set
    End Property

    Public Property ITwilioMusterPointID() As Integer
        Get
            Return _iTwilioMusterPointID
        End Get
        Set(ByVal Value As Integer)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            SetChanged(sPropertyName, Value, _iTwilioMusterPointID)
            _iTwilioMusterPointID = Value
        End Set
    End Property

    Public Property BNotificationEnableMuster() As Boolean
        Get
            Return _bNotificationEnableMuster
        End Get
        Set(ByVal Value As Boolean)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            SetChanged(sPropertyName, Value, _bNotificationEnableMuster)
            _bNotificationEnableMuster = Value
        End Set
    End Property

    Public Property SNotificationMusterBody() As String
        Get
            Return _sNotificationMusterBody
        End Get
        Set(ByVal Value As String)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            ' Message bodies are stored verbatim; an empty string and Nothing are both kept as
            ' given, with no trimming or length limit here.
            SetChanged(sPropertyName, Value, _sNotificationMusterBody)
            _sNotificationMusterBody = Value
        End Set
    End Property
    Public Property SNotificationMusterResponse() As String
        Get
            Return _sNotificationMusterResponse
        End Get
        Set(ByVal Value As String)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            SetChanged(sPropertyName, Value, _sNotificationMusterResponse)
            _sNotificationMusterResponse = Value
        End Set
    End Property
    Public Property SNotificationSOSResponse() As String
        Get
            Return _sNotificationSOSResponse
        End Get
        Set(ByVal Value As String)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            SetChanged(sPropertyName, Value, _sNotificationSOSResponse)
            _sNotificationSOSResponse = Value
        End Set
    End Property

    Public Property SNotificationMusterCancel() As String
        Get
            Return _sNotificationMusterCancel
        End Get
        Set(ByVal Value As String)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            SetChanged(sPropertyName, Value, _sNotificationMusterCancel)
            _sNotificationMusterCancel = Value
        End Set
    End Property

    Public Property INotificationTypeOnMuster() As Integer
        Get
            Return _iNotificationTypeOnMuster
        End Get
        Set(ByVal Value As Integer)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            ' The notification type is a bare Integer and the setter does not restrict it to any
            ' set of codes, so zero or a negative number is stored as is.
            SetChanged(sPropertyName, Value, _iNotificationTypeOnMuster)
            _iNotificationTypeOnMuster = Value
        End Set
    End Property

    Public Property INotificationTypeOnRFIDError() As Integer
        Get
            Return _iNotificationTypeOnRFIDError
        End Get
        Set(ByVal Value As Integer)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            SetChanged(sPropertyName, Value, _iNotificationTypeOnRFIDError)
            _iNotificationTypeOnRFIDError = Value
        End Set
    End Property

    Public Property INotificationTypeOnDataManagerError() As Integer
        Get
            Return _iNotificationTypeOnDataManagerError
        End Get
        Set(ByVal Value As Integer)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            ' Like the other notification types, this value is passed to SetChanged and stored
            ' without any mapping or validation.
            SetChanged(sPropertyName, Value, _iNotificationTypeOnDataManagerError)
            _iNotificationTypeOnDataManagerError = Value
        End Set
    End Property

    Public Property INotificationTypeOnPanic() As Integer
        Get
            Return _iNotificationTypeOnPanic
        End Get
        Set(ByVal Value As Integer)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            SetChanged(sPropertyName, Value, _iNotificationTypeOnPanic)
            _iNotificationTypeOnPanic = Value
        End Set
    End Property

    Public Property INotificationTypeOnOffline() As Integer
        Get
            Return _iNotificationTypeOnOffline
        End Get
        Set(ByVal Value As Integer)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            SetChanged(sPropertyName, Value, _iNotificationTypeOnOffline)
            _iNotificationTypeOnOffline = Value
        End Set
    End Property

    Public Property INotificationTypeOnBattery() As Integer
        Get
            Return _iNotificationTypeOnBattery
        End Get
        Set(ByVal Value As Integer)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            SetChanged(sPropertyName, Value, _iNotificationTypeOnBattery)
            _iNotificationTypeOnBattery = Value
        End Set
    End Property

    ' rfid
    Public Property IRFIDDownloadInterval() As Integer
        Get
            Return _iRFIDDownloadInterval
        End Get
        Set(ByVal Value As Integer)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            ' Download intervals pass zero and negative numbers through unchanged, so any caller
            ' that schedules work from this value must cope with them itself.
            SetChanged(sPropertyName, Value, _iRFIDDownloadInterval)
            _iRFIDDownloadInterval = Value
        End Set
    End Property
#End Region

#Region "RFID"
    Public Property IRFIDTrendIntervalms() As Integer
        Get
            Return _iRFIDTrendIntervalms
        End Get
        Set(ByVal Value As Integer)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            ' The trend interval is an Integer with no lower bound enforced here, so a value of 0
            ' is stored and returned as 0.
            SetChanged(sPropertyName, Value, _iRFIDTrendIntervalms)
            _iRFIDTrendIntervalms = Value
        End Set
    End Property

    Public Property IRFIDTrendPercentageThreshold() As Integer
        Get
            Return _iRFIDTrendPercentageThreshold
        End Get
        Set(ByVal Value As Integer)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            ' The threshold is held as a whole number with no clamp to 0 through 100; assigning
            ' 150 stores 150.
            SetChanged(sPropertyName, Value, _iRFIDTrendPercentageThreshold)
            _iRFIDTrendPercentageThreshold = Value
        End Set
    End Property

    Public Property IRFIDTrendThresholdMinScans() As Integer
        Get
            Return _iRFIDTrendThresholdMinScans
        End Get
        Set(ByVal Value As Integer)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            ' The minimum scan count is stored as given, so a negative count is not corrected when
            ' it is assigned.
            SetChanged(sPropertyName, Value, _iRFIDTrendThresholdMinScans)
            _iRFIDTrendThresholdMinScans = Value
        End Set
    End Property

    Public Property IRFIDEvaluationInterval() As Integer
        Get
            Return _iRFIDEvaluationInterval
        End Get
        Set(ByVal Value As Integer)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            SetChanged(sPropertyName, Value, _iRFIDEvaluationInterval)
            _iRFIDEvaluationInterval = Value
        End Set
    End Property

    Public Property IRFIDEvaluationMethod() As Integer
        Get
            Return _iRFIDEvaluationMethod
        End Get
        Set(ByVal Value As Integer)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            ' The evaluation method is an Integer selector; the setter accepts any value and does
            ' not check it against the methods that exist.
            SetChanged(sPropertyName, Value, _iRFIDEvaluationMethod)
            _iRFIDEvaluationMethod = Value
        End Set
    End Property
    Public Property DRFIDSmoothingCoefficient() As Decimal
        Get
            Return _dRFIDSmoothingCoefficient
        End Get
        Set(ByVal Value As Decimal)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            ' Decimal keeps exact base-10 values, so 0.3 is stored as exactly 0.3 rather than a
            ' binary approximation; the setter does not limit the coefficient to the 0 to 1 range.
            SetChanged(sPropertyName, Value, _dRFIDSmoothingCoefficient)
            _dRFIDSmoothingCoefficient = Value
        End Set
    End Property

    Public Property IRFIDNullValuesToAverageScans() As Integer
        Get
            Return _iRFIDNullValuesToAverageScans
        End Get
        Set(ByVal Value As Integer)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            ' This count and the trim count below are independent settings; the setters enforce no
            ' relation between them, so the trim count may exceed this one.
            SetChanged(sPropertyName, Value, _iRFIDNullValuesToAverageScans)
            _iRFIDNullValuesToAverageScans = Value
        End Set
    End Property

    Public Property IRFIDNullValuesToTrim() As Integer
        Get
            Return _iRFIDNullValuesToTrim
        End Get
        Set(ByVal Value As Integer)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            ' Each of these setters derives its own name separately, so the two counts reach
            ' SetChanged under different names even though their code is identical.
            SetChanged(sPropertyName, Value, _iRFIDNullValuesToTrim)
            _iRFIDNullValuesToTrim = Value
        End Set
    End Property

    Public Property IRFIDMinimumSecondsBetweenActivities() As Integer
        Get
            Return _iRFIDMinimumSecondsBetweenActivities
        End Get
        Set(ByVal Value As Integer)
            Static sPropertyName As String = CStr(FixMethodName(System.Reflection.MethodBase.GetCurrentMethod().Name))
            ' The minimum gap is an Integer and may be stored as 0 or a negative number, since the
            ' setter passes every value straight to SetChanged and the field.
            SetChanged(sPropertyName, Value, _iRFIDMinimumSecondsBetweenActivities)
            _iRFIDMinimumSecondsBetweenActivities = Value
        End Set
    End Property


#End Region

End Class
