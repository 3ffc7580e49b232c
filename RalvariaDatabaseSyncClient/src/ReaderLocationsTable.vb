''' <summary>
''' Describes the reader_locations table, which keeps a reader's location as one location_lat_lng
''' string rather than as numeric columns.
''' </summary>
<DBTableVersion(iTableVersion:=1)>
Public Class ReaderLocationsTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "reader_locations"
    End Function

    <DBTypeInteger>
    Public reader_id As Integer

    <DBTypeString>
    Public location_lat_lng As String

End Class
