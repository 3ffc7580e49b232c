''' <summary>
''' Describes the items_pictures table, a picture keyed by item_id and stored as IMAGE or BLOB. The
''' table is excluded from sync.
''' </summary>
Public Class ItemsPicturesTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "items_pictures"
    End Function
    Public Overrides Function IsSyncTable() As Boolean
        Return False
    End Function
    <DBTypeInteger>
    Public item_id As Integer
    <DBTypeImage>
    Public picture As Image
End Class
