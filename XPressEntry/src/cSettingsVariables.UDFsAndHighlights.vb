' Adds persisted-setting properties to the partial cSettingsVariables class: legacy UDF and BDF
' text slots, four hash strings, occupant highlight options, and reader, HTTP and exchange values.
' Each property wraps a private backing field and uses one setter shape: a per-instance Static key
' taken from the setter's own reflected name, a call to SetChanged with that key, the incoming
' value and the current field value, then the assignment. Because SetChanged runs before the field
' is overwritten, it receives both old and new values. Getters only return the field.
Imports Ralvaria.Models.Attributes

Partial Public Class cSettingsVariables
	''' <summary>
	''' The attribute carries a reason string that routes readers to the UDFs table; the setter
	''' still records changes through SetChanged like every other property here.
	''' </summary>
	<JsonExportIgnoreAttribute("Deprecated UDF setting - use UDFs table instead")>
	Public Property UDF4 As String
		Get
			Return _uDF4
		End Get
		Set(ByVal value As String)
			Static K As String = FixMethodName(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			' Receives the key, the proposed value and the still-unchanged field; swapping this
			' line with the next would pass the new value in both positions, so the two arguments
			' would be identical.
			SetChanged(K, value, _uDF4)
			' The assignment is unconditional: it happens even when the value equals the current
			' one, since nothing here depends on SetChanged's outcome.
			_uDF4 = value
		End Set
	End Property
	<JsonExportIgnoreAttribute("Deprecated UDF setting - use UDFs table instead")>
	Public Property UDF5 As String
		Get
			Return _uDF5
		End Get
		Set(ByVal value As String)
			Static K As String = FixMethodName(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _uDF5)
			_uDF5 = value
		End Set
	End Property
	<JsonExportIgnoreAttribute("Deprecated UDF setting - use UDFs table instead")>
	Public Property UDF6 As String
		Get
			Return _uDF6
		End Get
		Set(ByVal value As String)
			Static K As String = FixMethodName(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _uDF6)
			_uDF6 = value
		End Set
	End Property
	<JsonExportIgnoreAttribute("Deprecated UDF setting - use UDFs table instead")>
	Public Property UDF7 As String
		Get
			Return _uDF7
		End Get
		Set(ByVal value As String)
			Static K As String = FixMethodName(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _uDF7)
			_uDF7 = value
		End Set
	End Property
	<JsonExportIgnoreAttribute("Deprecated UDF setting - use UDFs table instead")>
	Public Property UDF8 As String
		Get
			Return _uDF8
		End Get
		Set(ByVal value As String)
			Static K As String = FixMethodName(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _uDF8)
			_uDF8 = value
		End Set
	End Property
	<JsonExportIgnoreAttribute("Deprecated UDF setting - use UDFs table instead")>
	Public Property UDF9 As String
		Get
			Return _uDF9
		End Get
		Set(ByVal value As String)
			Static K As String = FixMethodName(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _uDF9)
			_uDF9 = value
		End Set
	End Property
	<JsonExportIgnoreAttribute("Deprecated UDF setting - use UDFs table instead")>
	Public Property UDF10 As String
		Get
			Return _uDF10
		End Get
		Set(ByVal value As String)
			Static K As String = FixMethodName(System.Reflection.MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _uDF10)
			_uDF10 = value
		End Set
	End Property

	''' <summary>
	''' The BDF slots follow the UDF pattern under a different attribute reason; the call split
	''' across two lines at 89 behaves exactly like the single-line form above.
	''' </summary>
	<JsonExportIgnoreAttribute("Deprecated BDF setting - use UDFs table instead")>
	Public Property BDFWithType1 As String
		Get
			Return _bDFWithType1
		End Get
		Set(ByVal value As String)
			Static K As String = FixMethodName(System.Reflection.
										   MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _bDFWithType1)
			_bDFWithType1 = value
		End Set
	End Property
	<JsonExportIgnoreAttribute("Deprecated BDF setting - use UDFs table instead")>
	Public Property BDFWithType2 As String
		Get
			Return _bDFWithType2
		End Get
		Set(ByVal value As String)
			Static K As String = FixMethodName(System.Reflection.
										   MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _bDFWithType2)
			_bDFWithType2 = value
		End Set
	End Property
	<JsonExportIgnoreAttribute("Deprecated BDF setting - use UDFs table instead")>
	Public Property BDFWithType3 As String
		Get
			Return _bDFWithType3
		End Get
		Set(ByVal value As String)
			Static K As String = FixMethodName(System.Reflection.
										   MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _bDFWithType3)
			_bDFWithType3 = value
		End Set
	End Property

	''' <summary>
	''' The hash properties carry no export-ignore attribute, unlike the UDF and BDF slots. Nothing
	''' is hashed here: the class stores whatever string it is given.
	''' </summary>
	Public Property EmployeesHash As String
		Get
			Return _employeesHash
		End Get
		Set(ByVal value As String)
			Static K As String = FixMethodName(System.Reflection.
										   MethodInfo.GetCurrentMethod.Name)
			' Same order as the other setters, so SetChanged sees the hash held before this
			' assignment.
			SetChanged(K, value, _employeesHash)
			_employeesHash = value
		End Set
	End Property

	Public Property EquipmentHash As String
		Get
			Return _equipmentHash
		End Get
		Set(ByVal value As String)
			Static K As String = FixMethodName(System.Reflection.
										   MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _equipmentHash)
			_equipmentHash = value
		End Set
	End Property

	Public Property ReadersHash As String
		Get
			Return _readersHash
		End Get
		Set(ByVal value As String)
			Static K As String = FixMethodName(System.Reflection.
										   MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _readersHash)
			_readersHash = value
		End Set
	End Property

	Public Property DoorsHash As String
		Get
			Return _doorsHash
		End Get
		Set(ByVal value As String)
			Static K As String = FixMethodName(System.Reflection.
										   MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _doorsHash)
			_doorsHash = value
		End Set
	End Property

	''' <summary>
	''' SetChanged is called with Boolean, Integer, Color and DateTime values in this file, not only
	''' strings, so it must accept each of those types.
	''' </summary>
	Public Property HighlightOccupants As Boolean
		Get
			Return _highlightOccupants
		End Get
		Set(ByVal value As Boolean)
			Static K As String = FixMethodName(System.Reflection.
										   MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _highlightOccupants)
			_highlightOccupants = value
		End Set
	End Property

	''' <summary>
	''' No range check is made, so zero, negative or very large durations are stored and reported
	''' exactly as given.
	''' </summary>
	Public Property OccupantHighlightDuration_1 As Integer
		Get
			Return _occupantHighlightDuration_1
		End Get
		Set(ByVal value As Integer)
			Static K As String = FixMethodName(System.Reflection.
										   MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _occupantHighlightDuration_1)
			_occupantHighlightDuration_1 = value
		End Set
	End Property

	Public Property OccupantHighlightDuration_2 As Integer
		Get
			Return _occupantHighlightDuration_2
		End Get
		Set(ByVal value As Integer)
			Static K As String = FixMethodName(System.Reflection.
										   MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _occupantHighlightDuration_2)
			_occupantHighlightDuration_2 = value
		End Set
	End Property

	Public Property OccupantHighlightDuration_3 As Integer
		Get
			Return _occupantHighlightDuration_3
		End Get
		Set(ByVal value As Integer)
			Static K As String = FixMethodName(System.Reflection.
										   MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _occupantHighlightDuration_3)
			_occupantHighlightDuration_3 = value
		End Set
	End Property

	''' <summary>
	''' Color is a structure, so the getter hands out a copy; the stored colour changes only through
	''' this setter, which keeps every change passing through SetChanged.
	''' </summary>
	Public Property OccupantHighlightColor_1 As System.Drawing.Color
		Get
			Return _occupantHighlightColor_1
		End Get
		Set(ByVal value As System.Drawing.Color)
			Static K As String = FixMethodName(System.Reflection.
										   MethodInfo.GetCurrentMethod.Name)
			' Both arguments are Color values, compared or recorded by SetChanged before the field
			' takes the new colour.
			SetChanged(K, value, _occupantHighlightColor_1)
			_occupantHighlightColor_1 = value
		End Set
	End Property

	Public Property OccupantHighlightColor_2 As System.Drawing.Color
		Get
			Return _occupantHighlightColor_2
		End Get
		Set(ByVal value As System.Drawing.Color)
			Static K As String = FixMethodName(System.Reflection.
										   MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _occupantHighlightColor_2)
			_occupantHighlightColor_2 = value
		End Set
	End Property

	Public Property OccupantHighlightColor_3 As System.Drawing.Color
		Get
			Return _occupantHighlightColor_3
		End Get
		Set(ByVal value As System.Drawing.Color)
			Static K As String = FixMethodName(System.Reflection.
										   MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _occupantHighlightColor_3)
			_occupantHighlightColor_3 = value
		End Set
	End Property

	Public Property SReaderDefaultDataFilename As String
		Get
			Return _sReaderDefaultDataFilename
		End Get
		Set(ByVal value As String)
			Static K As String = FixMethodName(System.Reflection.
										   MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _sReaderDefaultDataFilename)
			_sReaderDefaultDataFilename = value
		End Set
	End Property

	''' <summary>
	''' DateTime is also a value type, so the same copy-on-read holds as for the colours.
	''' </summary>
	Public Property DtReaderDefaultDataTimestamp As DateTime
		Get
			Return _dtReaderDefaultDataTimestamp
		End Get
		Set(ByVal value As DateTime)
			Static K As String = FixMethodName(System.Reflection.
										   MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _dtReaderDefaultDataTimestamp)
			_dtReaderDefaultDataTimestamp = value
		End Set
	End Property

	''' <summary>
	''' The integer is stored without validation; callers that use it must cope with zero or
	''' negative values themselves.
	''' </summary>
	Public Property IHttpTimeout As Integer
		Get
			Return _iHttpTimeout
		End Get
		Set(ByVal value As Integer)
			Static K As String = FixMethodName(System.Reflection.
										   MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _iHttpTimeout)
			_iHttpTimeout = value
		End Set
	End Property

	''' <summary>
	''' A plain string setting handled like the others, with no transformation of the value before
	''' it is stored.
	''' </summary>
	Public Property SFreedomKey As String
		Get
			Return _sFreedomKey
		End Get
		Set(ByVal value As String)
			Static K As String = FixMethodName(System.Reflection.
										   MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _sFreedomKey)
			_sFreedomKey = value
		End Set
	End Property

	''' <summary>
	''' The Boolean flag follows the same key, notify, assign order as every property in the class
	''' part.
	''' </summary>
	Public Property BUseRNExchange As Boolean
		Get
			Return _bUseRNExchange
		End Get
		Set(ByVal value As Boolean)
			Static K As String = FixMethodName(System.Reflection.
										   MethodInfo.GetCurrentMethod.Name)
			SetChanged(K, value, _bUseRNExchange)
			_bUseRNExchange = value
		End Set
	End Property

End Class
