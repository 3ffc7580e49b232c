' Maps the activity_queue table; the constructor marks it enabled, and its IsSyncTable override
' returns False.
Imports Ralvaria.Utilities

Public Class ActivityQueueTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "activity_queue"
    End Function

    <DBTypeString>
    Public request As String
    ''' <summary>
    ''' The column type comes from the attribute and not the field, so this String field still
    ''' produces an INT column.
    ''' </summary>
    <DBTypeInteger>
    Public reader_id As String

    <DBTypeDateTime>
    Public timestamp As DateTime

    <DBTypeText>
    Public message_content As String

    Public Sub New()
        IsEnabled = True
    End Sub

    Public Overrides Function IsSyncTable() As Boolean
        Return False
    End Function
End Class
