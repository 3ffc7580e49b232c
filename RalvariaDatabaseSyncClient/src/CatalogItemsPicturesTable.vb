''' <summary>
''' Describes the catalog_items_pictures table as a GenericTable subclass, where each attributed
''' public field is one column, here an item id and its picture.
''' </summary>
Public Class CatalogItemsPicturesTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "catalog_items_pictures"
    End Function
    ''' <summary>
    ''' Overrides GenericTable's default of True.
    ''' </summary>
    Public Overrides Function IsSyncTable() As Boolean
        Return False
    End Function
    <DBTypeInteger>
    Public catalog_item_id As String
    <DBTypeImage>
    Public picture As Image
End Class
