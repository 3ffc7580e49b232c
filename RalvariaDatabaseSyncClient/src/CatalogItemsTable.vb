''' <summary>
''' Describes the catalog_items table. Prices, the check-in interval and the UPC are kept as
''' VARCHAR(255) text rather than numbers, while the manufacturer, category, picture and default
''' item type are plain integer columns.
''' </summary>
Public Class CatalogItemsTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "catalog_items"
    End Function
    <DBTypeString>
    Public description As String
    <DBTypeString>
    Public mfg_part_url As String
    <DBTypeInteger>
    Public manufacturer_id As Integer
    <DBTypeString>
    Public manufacturer_model As String
    <DBTypeString>
    Public default_check_in_interval As String
    <DBTypeInteger>
    Public category_id As Integer
    <DBTypeString>
    Public msrp As String
    <DBTypeString>
    Public cost As String
    <DBTypeString>
    Public upc As String
    <DBTypeInteger>
    Public catalog_item_picture_id As Integer
    <DBTypeInteger>
    Public default_item_type As Integer
End Class
