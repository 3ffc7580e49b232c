Namespace Utilities
    ''' <summary>Number-to-text conversions.</summary>
    Partial Public Class Conversions
        ''' <summary>The value in upper-case hex with at least iMinDigits digits: IntToHex(26, 4) gives "001A".</summary>
        Public Shared Function IntToHex(iValue As Integer, iMinDigits As Integer) As String
            Return Hex(iValue).PadLeft(iMinDigits, "0"c)
        End Function
    End Class
End Namespace
