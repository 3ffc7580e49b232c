''' <summary>
''' Describes the reader_profiles table: a name plus JSON settings in unsized TEXT. The constructor
''' marks the table enabled.
''' </summary>
Public Class ReaderProfilesTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "reader_profiles"
    End Function
    <DBTypeString>
    Public name As String
    <DBTypeText>
    Public json_settings As String
    Public Sub New()
        IsEnabled = True
    End Sub
End Class
