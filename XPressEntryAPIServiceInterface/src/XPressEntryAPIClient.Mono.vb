Imports System.ServiceModel

Partial Public Class cXPressEntryAPIServiceInterface

    Partial Private Class XPressEntryAPIClient
        Inherits DuplexClientBase(Of XPressEntry.IXPressEntryAPI)

        ''' <summary>
        ''' Mono's net.tcp duplex channel never completes the closing handshake (Close waits out CloseTimeout and then
        ''' throws TimeoutException), so under Mono the channel is aborted, which ends the session on the service too.
        ''' .NET Framework closes it as before.
        ''' </summary>
        Public Shadows Sub Close()
            If Type.GetType("Mono.Runtime") IsNot Nothing Then
                MyBase.Abort()
            Else
                MyBase.Close()
            End If
        End Sub
    End Class

End Class
