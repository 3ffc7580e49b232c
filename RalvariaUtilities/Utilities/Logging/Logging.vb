Imports System.Runtime.Serialization

Namespace Utilities.Logging

    ''' <summary>
    ''' One level a member; the other spellings the parts use are members with their level's value.
    ''' </summary>
    Public Enum LOG_TYPE
        DEBUG = 0
        DEBUGGING = 0
        DEBUG_LOG = 0
        INFORMATION = 1
        INFO = 1
        INFORMATION_LOG = 1
        NOTE = 1
        WARNING = 2
        WARN = 2
        WARNING_LOG = 2
        ERR = 3
        [ERROR] = 3
        ERROR_ = 3
        Error1 = 3
        Error2 = 3
        Error3 = 3
        LT_ERROR = 3
        LOG_ERROR = 3
        ERROR_LOG = 3
        CRITICAL = 4
        ALARM = 5
        LOG_ACTIVITY = 6
    End Enum

    Public Enum LOG_SOURCE
        ADM_VB = 0
        MAIN = 1
        ENGINE_MAIN = 2
        SERVER = 3
        Services = 4
        Alarm = 5
        Reports = 6
        LS_WEB_ADMIN = 7
    End Enum

    Public Delegate Sub WriteLogDelegate(sMsg As String, eType As LOG_TYPE, eSource As LOG_SOURCE)

    ''' <summary>One log line as the service hands it to its clients.</summary>
    <DataContract>
    Public Class LogEntry
        <DataMember> Public Message As String
        <DataMember> Public Type As LOG_TYPE
        <DataMember> Public Source As LOG_SOURCE
        <DataMember> Public Timestamp As Date

        Public Sub New()
        End Sub

        Public Sub New(sMsg As String, eType As LOG_TYPE, eSource As LOG_SOURCE)
            Message = sMsg : Type = eType : Source = eSource : Timestamp = Date.Now
        End Sub
    End Class

End Namespace
