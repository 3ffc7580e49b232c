Imports System.Security
Imports System.Environment
Imports System.Reflection
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports RalvariaReports
Imports Ralvaria.Models
Imports RalvariaUtilities
Imports Ralvaria.Authentication

Partial Public Class cSettingsVariables

#Region "Properties"

	''' <summary>
	''' The Integer is stored without bounds, so zero or a negative number of days reaches
	''' SetChanged and the field unchanged. For example, setting 90 while the field holds 30 calls
	''' SetChanged(name, 90, 30) and then stores 90.
	''' </summary>
	Public Property IPasswordExpirationDays() As Integer
		Get
			Return _iPasswordExpirationDays
		End Get

		Set(ByVal Value As Integer)
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			' This call must come before the assignment below, while the field still holds the old
			' value. Swapping the two lines would pass the new value as both the new and the old
			' one. No equality check is made here, so assigning the same value again still reaches
			' SetChanged.
			SetChanged(methodName, Value, _iPasswordExpirationDays)
			_iPasswordExpirationDays = Value
		End Set
	End Property

	Public Property IRefreshTokenExpirationMinutes() As Integer
		Get
			Return _iRefreshTokenExpirationMinutes
		End Get

		Set(ByVal Value As Integer)
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, Value, _iRefreshTokenExpirationMinutes)
			_iRefreshTokenExpirationMinutes = Value
		End Set
	End Property
	''' <summary>
	''' An unset Boolean field holds False, so the first assignment records False as the old value.
	''' </summary>
	Public Property BEnableGenderField As Boolean
		Get
			Return _BEnableGenderField
		End Get
		Set
			' A Set with no parameter list still receives the new value as the implicit Value. The
			' recorded name is still taken from the setter method, as in the other properties.
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, Value, _BEnableGenderField)
			_BEnableGenderField = Value
		End Set

	End Property

	''' <summary>
	''' The two GPS flags are stored in separate fields, and setting one does not change the other.
	''' </summary>
	Public Property BShowDoorGPSCoordinates() As Boolean
		Get
			Return _bShowDoorGPSCoordinates
		End Get

		Set(ByVal Value As Boolean)
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, Value, _bShowDoorGPSCoordinates)
			_bShowDoorGPSCoordinates = Value
		End Set
	End Property

	''' <summary>
	''' The recorded name is taken from this property's own setter, so each GPS flag is tracked
	''' under its own name.
	''' </summary>
	Public Property BShowGPSColumnsInActivityHistory() As Boolean
		Get
			Return _bShowGPSColumnsInActivityHistory
		End Get

		Set(ByVal Value As Boolean)
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, Value, _bShowGPSColumnsInActivityHistory)
			_bShowGPSColumnsInActivityHistory = Value
		End Set
	End Property
	''' <summary>
	''' The interval is an unchecked Integer, and the unit it counts is not fixed by this setter.
	''' </summary>
	Public Property INotificationExpirationInterval As Integer
		Get
			Return _iNotificationExpirationInterval
		End Get
		Set
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, Value, _iNotificationExpirationInterval)
			_iNotificationExpirationInterval = Value
		End Set
	End Property


	''' <summary>
	''' Like the other notification values, a zero or negative delay is stored and recorded without
	''' change.
	''' </summary>
	Public Property INotificationRecipientDelay As Integer
		Get
			Return _iNotificationRecipientDelay
		End Get
		Set
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, Value, _iNotificationRecipientDelay)
			_iNotificationRecipientDelay = Value
		End Set
	End Property

	''' <summary>
	''' The recorded name comes from the property, INotificationPurgeMins, not from the field
	''' _iNotificationPurgeTime. Renaming the property changes what is recorded; renaming the field
	''' does not.
	''' </summary>
	Public Property INotificationPurgeMins As Integer
		Get
			Return _iNotificationPurgeTime
		End Get
		Set
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, Value, _iNotificationPurgeTime)
			_iNotificationPurgeTime = Value
		End Set
	End Property

	''' <summary>
	''' Separate from INotificationPurgeMins, which stores into a field with a different name. Each
	''' keeps its own value.
	''' </summary>
	Public Property INotificationMaxAge As Integer
		Get
			Return _iNotificationMaxAge
		End Get
		Set
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, Value, _iNotificationMaxAge)
			_iNotificationMaxAge = Value
		End Set
	End Property

	Public Property DataManagerFolder() As String
		Get
			Return _dataManagerFolder
		End Get
		Set(value As String)
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			' This field has no initializer, so the first assignment passes Nothing as the old
			' value.
			SetChanged(methodName, value, _dataManagerFolder)
			_dataManagerFolder = value
		End Set
	End Property
	''' <summary>
	''' The string is stored exactly as given, with no trimming or path checks, and Nothing or an
	''' empty string is accepted.
	''' </summary>
	Public Property UpdatedDefaultReportLocation() As String
		Get
			Return _updatedDefaultReportLocation
		End Get
		Set(value As String)
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, value, _updatedDefaultReportLocation)
			_updatedDefaultReportLocation = value
		End Set
	End Property
	''' <summary>
	''' Separate from UpdatedDefaultReportLocation. Setting one location leaves the other field as
	''' it was.
	''' </summary>
	Public Property UpdatedDefaultReportFilesLocation() As String
		Get
			Return _updatedDefaultReportFilesLocation
		End Get
		Set(value As String)
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, value, _updatedDefaultReportFilesLocation)
			_updatedDefaultReportFilesLocation = value
		End Set
	End Property

	''' <summary>
	''' The quality is not clamped to any range here, so out-of-range numbers are stored and
	''' recorded unchanged.
	''' </summary>
	Public Property ThumbnailQuality As Integer
		Get
			Return _thumbnailQuality
		End Get
		Set
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, Value, _thumbnailQuality)
			_thumbnailQuality = Value
		End Set
	End Property


	''' <summary>
	''' The size is stored as given, and the value is not tied to ThumbnailQuality.
	''' </summary>
	Public Property ThumbnailSize As Integer
		Get
			Return _thumbnailSize
		End Get
		Set
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, Value, _thumbnailSize)
			_thumbnailSize = Value
		End Set
	End Property

	''' <summary>
	''' The device count is not checked, so zero or a negative count is stored.
	''' </summary>
	Public Property HandheldSetupNumberDevices As Integer
		Get
			Return _handheldSetupNumberDevices
		End Get
		Set
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, Value, _handheldSetupNumberDevices)
			_handheldSetupNumberDevices = Value
		End Set
	End Property

	''' <summary>
	''' The prefix is kept exactly as assigned, including leading or trailing spaces.
	''' </summary>
	Public Property HandheldSetupPrefixName As String
		Get
			Return _handheldSetupPrefixName
		End Get
		Set
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, Value, _handheldSetupPrefixName)
			_handheldSetupPrefixName = Value
		End Set
	End Property

	''' <summary>
	''' Only the flag is stored. Setting it has no other effect in this setter.
	''' </summary>
	Public Property HandheldSetupAutoCreateDoors As Boolean
		Get
			Return _handheldSetupAutoCreateDoors
		End Get
		Set
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, Value, _handheldSetupAutoCreateDoors)
			_handheldSetupAutoCreateDoors = Value
		End Set
	End Property

	''' <summary>
	''' Until this property is first set, the field holds DateTime.MinValue, the default for an
	''' unassigned DateTime. That is the old value the first assignment records.
	''' </summary>
	Public Property HandheldSetupRegistrationExpires As DateTime
		Get
			Return _handheldSetupRegistrationExpires
		End Get
		Set
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, Value, _handheldSetupRegistrationExpires)
			_handheldSetupRegistrationExpires = Value
		End Set
	End Property

	''' <summary>
	''' The profile ID is not checked against any existing profile before it is stored.
	''' </summary>
	Public Property HandheldSetupReaderProfileID As Integer
		Get
			Return _handheldSetupReaderProfileID
		End Get
		Set
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, Value, _handheldSetupReaderProfileID)
			_handheldSetupReaderProfileID = Value
		End Set
	End Property

	''' <summary>
	''' The host name is stored without trimming or format checks, and Nothing is accepted.
	''' </summary>
	Public Property ServerHostName As String
		Get
			Return _serverHostName
		End Get
		Set
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, Value, _serverHostName)
			_serverHostName = Value
		End Set
	End Property


	''' <summary>
	''' This setter does nothing beyond SetChanged and the assignment.
	''' </summary>
	Public Property DisableLessSecureRegistration As Boolean
		Get
			Return _disableLessSecureRegistration
		End Get
		Set
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, Value, _disableLessSecureRegistration)
			_disableLessSecureRegistration = Value
		End Set
	End Property

	''' <summary>
	''' The display flags from here to the end all use the same pattern, each with its own field and
	''' recorded name.
	''' </summary>
	Public Property ShowReaderMerging As Boolean
		Get
			Return _showReaderMerging
		End Get
		Set
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, Value, _showReaderMerging)
			_showReaderMerging = Value
		End Set
	End Property

	Public Property ShowIDScanOptions As Boolean
		Get
			Return _showIDScanOptions
		End Get
		Set
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, Value, _showIDScanOptions)
			_showIDScanOptions = Value
		End Set
	End Property

	''' <summary>
	''' ShowReaderTimezones and ShowTimezones are stored independently, and setting one does not
	''' change the other.
	''' </summary>
	Public Property ShowReaderTimezones As Boolean
		Get
			Return _showReaderTimezones
		End Get
		Set
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, Value, _showReaderTimezones)
			_showReaderTimezones = Value
		End Set
	End Property

	''' <summary>
	''' False until first assigned, so the first assignment records False as the old value.
	''' </summary>
	Public Property ShowRFID As Boolean
		Get
			Return _showRFID
		End Get
		Set
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, Value, _showRFID)
			_showRFID = Value
		End Set
	End Property

	''' <summary>
	''' The last property follows the same order as all the others: SetChanged runs before the field
	''' is overwritten.
	''' </summary>
	Public Property ShowTimezones As Boolean
		Get
			Return _showTimezones
		End Get
		Set
			Static methodName As String = CStr(FixMethodName(MethodBase.GetCurrentMethod().Name))
			SetChanged(methodName, Value, _showTimezones)
			_showTimezones = Value
		End Set
	End Property
#End Region

End Class
