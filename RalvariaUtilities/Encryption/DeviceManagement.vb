Namespace Encryption
    ''' <summary>
    ''' Identifies this computer to the XPressEntry service (its client reader).
    ''' </summary>
    Public Class DeviceManagement
        ''' <summary>
        ''' A stable id of this device: the SHA-256 of the machine name and the first non-loopback
        ''' network adapter's hardware address, as hex.
        ''' </summary>
        Public Shared Function GetDeviceId() As String
            Dim sMac As String = ""
            For Each nic In Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                If nic.NetworkInterfaceType <> Net.NetworkInformation.NetworkInterfaceType.Loopback Then
                    sMac = nic.GetPhysicalAddress().ToString()
                    If sMac <> "" Then Exit For
                End If
            Next
            Using sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
                Dim ba = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(Environment.MachineName & "|" & sMac))
                Return BitConverter.ToString(ba).Replace("-", "")
            End Using
        End Function
    End Class
End Namespace
