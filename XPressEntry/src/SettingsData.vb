' Carries a cSettingsVariables object as a serializable data contract and reloads its UDFs each
' time it is read.
Imports System.Runtime.Serialization

''' <summary>
''' Contains the SettingsVariables class
''' </summary>
<DataContract>
Public Class SettingsData
    <DataMember> Private SettingsVariables As cSettingsVariables

    Function GetSettingsVariables() As cSettingsVariables

        ' SettingsVariables must already be set, by the second constructor or by deserialization.
        SettingsVariables.LoadUDFs()
        Return SettingsVariables
    End Function

    Public Sub New()

    End Sub
    Public Sub New(settings As cSettingsVariables)
        SettingsVariables = settings

    End Sub
End Class
