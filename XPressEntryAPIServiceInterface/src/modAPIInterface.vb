' Polls the service connection on a self-rescheduling one-shot timer and reports each outcome
' through the service interface's status event, and supplies conversion helpers that turn database
' values, including DBNull, into typed values with fallbacks. The checker's timer first fires 500
' ms after construction and then re-arms itself after each check, 5000 ms after an expired session
' and 2000 ms otherwise, so two checks never overlap. StopRunning ends the polling by disabling
' and disposing the timer. The conversion helpers return a default whenever the value is DBNull or
' cannot be converted.
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntry
Imports XPressEntry.modXPEDataTypes
Imports Ralvaria.Models
Imports Ralvaria.Utilities

''' <summary>
''' Helper class to check if the service is available when the service is not running. 
''' </summary>
''' <remarks></remarks>
Public Class cCheckIfServiceIsAvailable
    ''' <summary>
    ''' May be Nothing; each check then skips all instance calls and leaves the status as not
    ''' available.
    ''' </summary>
    Dim m_Instance As cXPressEntryAPIServiceInterface = Nothing
    ''' <summary>
    ''' Created with an infinite period, so it fires once per arm; Reschedule re-arms it after each
    ''' check.
    ''' </summary>
    Dim tmrCheck As System.Threading.Timer = Nothing

    ''' <summary>
    ''' Checks if a service is availalbe 
    ''' </summary>
    Public Sub New(cInstance As cXPressEntryAPIServiceInterface)
        m_Instance = cInstance
        'Start the timer after 500 msec (to give one time to run the Init of cXPressEntryAPIServiceInterface and set any flags like m_bInUserMode)
        tmrCheck = New System.Threading.Timer(Sub(a) CheckService(), Nothing, 500, System.Threading.Timeout.Infinite)
    End Sub


    ''' <summary>
    ''' Setting the field to Nothing lets a later Reschedule see there is nothing to re-arm.
    ''' </summary>
    Public Sub StopRunning()
        If tmrCheck IsNot Nothing Then
            tmrCheck.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
            tmrCheck.Dispose()
            tmrCheck = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the token before testing expiry, so a session that can still be renewed is not
    ''' reported as expired.
    ''' </summary>
    Private Sub CheckService()
        Dim sErr As String = ""
        Dim rc As modXPEDataTypes.CONNECTION_STATUS = CONNECTION_STATUS.NOT_AVAILABLE
        If m_Instance IsNot Nothing Then
            m_Instance.RefreshTokenIfNeeded()
            If m_Instance.IsAuthExpired() Then
                m_Instance.RaiseOnServiceStatusChanged(False, modXPEDataTypes.CONNECTION_STATUS.AUTHENTICATION_REQUIRED, "Session expired. Please log in again.")
                Reschedule(5000)
                Return
            End If
            rc = m_Instance.CheckServiceConnection(True, sErr)
        End If

        ' Both authenticated states count as available and only the message differs; every other
        ' status reports unavailable with the error text.
        If rc = CONNECTION_STATUS.ALREADY_AUTHENTICATED Or rc = CONNECTION_STATUS.AUTHENTICATED Then
            If m_Instance IsNot Nothing Then
                If rc = CONNECTION_STATUS.AUTHENTICATED Then
                    m_Instance.RaiseOnServiceStatusChanged(True, rc, "Service Connected")
                Else
                    m_Instance.RaiseOnServiceStatusChanged(True, rc, "Service Available")
                End If
            End If
            Reschedule(2000)
        Else
            If m_Instance IsNot Nothing Then
                m_Instance.RaiseOnServiceStatusChanged(False, rc, sErr)
            End If
            Reschedule(2000)
        End If
    End Sub

    Private Sub Reschedule(iDueTime As Integer)
        ' Copied to a local so a concurrent StopRunning that clears the field cannot cause a null
        ' reference between the check and the Change call.
        Dim t As System.Threading.Timer = tmrCheck
        If t Is Nothing Then Return
        Try
            t.Change(iDueTime, System.Threading.Timeout.Infinite)
        Catch ex As ObjectDisposedException
            ' StopRunning disposed the timer meanwhile; no further run is wanted.
        End Try
    End Sub

End Class
Public Module modAPIInterface
    Public Const INVALID_ID As Integer = -1
    Public g_bRecordWasSaved As Boolean = False


    ''' <summary>
    ''' The Nothing default for bDefault means False; DBNull falls through to the handler label, as
    ''' does a failed CBool, and both return bDefault.
    ''' </summary>
    Public Function NullToBool(vArg As Object, Optional bDefault As Boolean = Nothing) As Boolean
        On Error GoTo ErrorHandler
        If vArg IsNot DBNull.Value Then
            NullToBool = CBool(vArg)
            GoTo ExitFunction
        End If
ErrorHandler:
        NullToBool = bDefault
ExitFunction:
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Delegates to NullToInteger, so the default of -1 matches.
    ''' </summary>
    Public Function NullToInt(vArg As Object, Optional bDefault As Integer = -1) As Integer
        Return NullToInteger(vArg, bDefault)
    End Function
    ''' <summary>
    ''' A value that CStr cannot convert leaves the preset default as the result.
    ''' </summary>
    Public Function NullToString(vArg As Object, Optional sDefault As String = "") As String
        NullToString = sDefault
        If vArg Is DBNull.Value OrElse vArg Is Nothing Then
            NullToString = sDefault
        Else
            Try
                Return CStr(vArg)
            Catch ex As Exception

            End Try
        End If
    End Function

    Public Function NullToInteger(Value As Object, Optional iDefault As Integer = -1) As Integer
        NullToInteger = iDefault
        Try
            ' CInt rounds fractions to the nearest even number, so 2.5 gives 2 and 3.5 gives 4;
            ' text such as "abc" throws and returns -1.
            If Not (IsDBNull(Value) Or Value Is Nothing) Then NullToInteger = CInt(Value)
        Catch
            NullToInteger = iDefault
        End Try
    End Function

    Public Function NullToDouble(Value As Object, Optional dDefault As Double = 0) As Double
        NullToDouble = dDefault
        Try
            ' Val reads only the leading numeric part, so "12abc" gives 12 and "abc" gives 0
            ' rather than the default.
            If Not IsDBNull(Value) Then NullToDouble = Val(Value)
        Catch
        End Try
    End Function

    Public Function NullToDate(Value As Object) As DateTime
        Try
            ' DBNull or a failed CDate leaves the function's default DateTime value.
            If Not IsDBNull(Value) Then NullToDate = CDate(Value)
        Catch
        End Try
    End Function

    Public Function NullToBoolean(Value As Object) As Boolean
        Try
            ' DBNull or a failed conversion gives False.
            If Not IsDBNull(Value) Then NullToBoolean = CBool(Value)
        Catch
        End Try
    End Function

    Public Function UtcNowForDBInsert() As DateTime
        ' The clock reading is UTC but the kind is Unspecified, so code that checks Kind will not
        ' treat it as UTC.
        Return New DateTime(DateTime.UtcNow.Ticks, DateTimeKind.Unspecified)
    End Function

End Module
