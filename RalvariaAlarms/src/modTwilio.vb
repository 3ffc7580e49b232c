' Twilio helpers: one reads messages sent to a number after a cutoff, the other normalizes phone
' numbers to a leading-"+" form used for sending, storing and comparing.
Option Strict On


Imports Twilio
Imports Twilio.Types
Imports Twilio.Rest.Api.V2010.Account

Public Module modTwilio

    Private Const TWILIO_PAGE_SIZE As Integer = 50

    ''' <summary>
    ''' Initializes the process-wide Twilio client with the given credentials, then reads every
    ''' message to sPhone sent after dtlast in pages of 50. On any exception, sErr gets its message
    ''' and the messages read so far are returned. An omitted dtlast is DateTime.MinValue.
    ''' </summary>
    Public Function DownloadTwilioMessages(SID As String, Token As String, sPhone As String, Optional ByRef sErr As String = "", Optional ByRef dtlast As DateTime = Nothing) As List(Of MessageResource)
        Dim lst As New List(Of MessageResource)
        Dim nPageSize As Integer = TWILIO_PAGE_SIZE
        TwilioClient.Init(SID, Token)

        Try
            Dim page As IEnumerator(Of MessageResource) = Nothing
            Dim opts = New ReadMessageOptions() With {.DateSentAfter = dtlast, .To = New PhoneNumber(sPhone)}
            opts.PageSize = nPageSize

            opts.PathAccountSid = SID
            page = MessageResource.Read(opts).GetEnumerator

            While page.MoveNext
                lst.Add(page.Current)
            End While
        Catch ex As Exception
            sErr = ex.Message
        End Try
        Return lst
    End Function

    ''' <summary>
    ''' Strips - / \ space ( ) _ and rejects non-digits other than "+" or results shorter than 9,
    ''' restoring sPhone and setting sErr. Without "+", a leading 1 is added when shorter than 11,
    ''' then "+": "555-123-4567" and "15551234567" both become "+15551234567". Empty input returns
    ''' True unchanged.
    ''' </summary>
    Public Function TryFormatPhoneForDbInsert(ByRef sPhone As String, ByRef sErr As String) As Boolean
        Dim bRes = True
        Dim sTemp As String = sPhone
        If sPhone.Length > 0 Then
            sPhone = sPhone.Replace("-", "").Replace("/", "").Replace("\", "").Replace(" ", "").Replace(")", "").Replace("(", "").Replace("_", "")
            Dim bStartsWithOne As Boolean = False
            If Not sPhone.StartsWith("+") Then
                bStartsWithOne = True
            End If
            Dim nLenGoal As Integer = 11
            If Not bStartsWithOne Then
                nLenGoal = 12
            End If
            Try
                For i = 0 To sPhone.Length - 1
                    If sPhone.Substring(i, 1) <> "+" Then
                        ' CInt throws on a non-digit character, which sends control to the Catch.
                        Dim n As Integer = CInt(sPhone.Substring(i, 1))
                    End If
                Next
            Catch ex As Exception
                sErr = "Phone number must be made up of 10 numbers including the area code.  No letters are allowed."
                sPhone = sTemp
                Return False
            End Try
            If sPhone.Length < 9 Then
                sErr = "Phone number " & sPhone & " is not long enough.  Please include area code."
                sPhone = sTemp
                Return False
            End If

            If bRes Then
                If bStartsWithOne AndAlso nLenGoal > sPhone.Length Then
                    sPhone = "1" & sPhone
                End If
                If bStartsWithOne Then
                    sPhone = "+" & sPhone
                End If
            End If
        End If
        Return bRes
    End Function

End Module
