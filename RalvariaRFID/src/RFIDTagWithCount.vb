' Records how many times a tag was seen and when it was first and last seen, marked as a data
' contract so it can be serialized.
Imports System.Runtime.Serialization

<DataContractAttribute()>
Public Class RFIDTagWithCount
    <DataMemberAttribute()>
    Public sTagNo As String = ""
    <DataMemberAttribute()>
    Public FirstSeenTimeStamp As DateTime
    <DataMemberAttribute()>
    Public LastSeenTimeStamp As DateTime
    <DataMemberAttribute()>
    Public iTimesSeenCount As Integer

    ''' <summary>
    ''' A new record counts the sighting that created it, so both timestamps match and the count
    ''' starts at 1.
    ''' </summary>
    Public Sub New(sTagIn As String, stamp As DateTime)
        sTagNo = sTagIn
        FirstSeenTimeStamp = stamp
        LastSeenTimeStamp = stamp
        iTimesSeenCount = 1
    End Sub
End Class
