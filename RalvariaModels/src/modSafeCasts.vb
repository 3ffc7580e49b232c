' Converts database field values, which may be DBNull, Nothing or of an unexpected type, into
' plain .NET values. Each converter catches its own conversion errors and returns a default
' instead of throwing. NullToInt forwards to NullToInteger, and both use INVALID_ID as their
' default.
Imports Ralvaria.Models.modXPEModelDataTypes

Public Module modSafeCasts

    ''' <summary>
    ''' Default for the integer converters, which keeps a missing value apart from a stored zero.
    ''' </summary>
    Public Const INVALID_ID As Integer = -1

    Public Function NullToBool(ByVal vArg As Object, Optional bDefault As Boolean = False) As Boolean

        ' A failing CBool, such as on "abc", jumps to L0 and returns bDefault, as DBNull does.
        On Error GoTo L0
        If vArg IsNot DBNull.Value Then
            NullToBool = CBool(vArg)
            Exit Function
        End If
    L0:
        NullToBool = bDefault
        On Error GoTo 0

    End Function

    Public Function NullToInt(ByVal vArg As Object, Optional bDefault As Integer = INVALID_ID) As Integer

        NullToInt = NullToInteger(vArg, bDefault)

    End Function

    Public Function NullToString(ByVal vArg As Object, Optional sDefault As String = "") As String

        ' Assigned first so that a CStr failure, swallowed by the empty Catch, still returns
        ' sDefault.
        NullToString = sDefault

        If vArg Is DBNull.Value Then
            NullToString = sDefault
        ElseIf vArg Is Nothing Then
            NullToString = sDefault
        Else
            Try
                NullToString = CStr(vArg)
            Catch ex As Exception
            End Try
        End If

    End Function

    Public Function NullToInteger(Value As Object, Optional iDefault As Integer = INVALID_ID) As Integer
        Dim iVal As Integer = iDefault
        Try
            If Not (IsDBNull(Value) Or Value Is Nothing) Then
                ' TryParse writes 0 into iVal on failure, so the default must be restored; "12.5"
                ' or "True" yields -1 with the default argument.
                If Integer.TryParse(CStr(Value), iVal) = False Then
                    iVal = iDefault
                End If
            End If
        Catch ex As Exception
            iVal = iDefault
        End Try
        NullToInteger = iVal
    End Function

    Public Function NullToDouble(Value As Object, Optional dDefault As Double = 0) As Double
        Dim dVal As Double = dDefault
        Try
            If Not (IsDBNull(Value)) Then
                ' Val reads only the leading numeric text, so "12abc" gives 12 and "abc" gives 0
                ' rather than dDefault.
                dVal = Val(Value)
            End If
        Catch ex As Exception
        End Try
        NullToDouble = dVal
    End Function

    Public Function NullToDate(Value As Object) As Date
        ' DBNull or a value CDate rejects yields 1 January 1970.
        Dim dVal As Date = New Date(1970, 1, 1)
        Try
            If Not (IsDBNull(Value)) Then
                dVal = CDate(Value)
            End If
        Catch ex As Exception
        End Try
        NullToDate = dVal
    End Function

    Public Function NullToNothingDate(Value As Object) As Date?
        Dim dVal As Date? = Nothing
        Try
            If Not (IsDBNull(Value)) Then
                dVal = CDate(Value)
            End If
        Catch ex As Exception
        End Try
        NullToNothingDate = dVal
    End Function

    Public Function NullableToDate(Value As Object) As Date?
        Dim dVal As Date? = Nothing
        ' Unlike NullToNothingDate, a Nothing input is mapped to Nothing explicitly before any
        ' cast.
        If Value Is DBNull.Value Then
            dVal = Nothing
        ElseIf Value Is Nothing Then
            dVal = Nothing
        Else
            Try
                dVal = CDate(Value)
            Catch ex As Exception
                dVal = Nothing
            End Try
        End If
        NullableToDate = dVal
    End Function

    Public Function NullToBoolean(Value As Object) As Boolean
        ' DBNull or a failing CBool gives False, with no caller-chosen default as NullToBool has.
        Dim bVal As Boolean = False
        Try
            If Not (IsDBNull(Value)) Then
                bVal = CBool(Value)
            End If
        Catch ex As Exception
        End Try
        NullToBoolean = bVal
    End Function

End Module
