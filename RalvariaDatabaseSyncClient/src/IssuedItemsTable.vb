''' <summary>
''' Describes the issued_items table, recording a quantity of an item issued to an entity identified
''' by a type and an id, with a note and a flag for local creation.
''' </summary>
Public Class IssuedItemsTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "issued_items"
    End Function
    <DBTypeInteger>
    Public item_id As Integer
    <DBTypeInteger>
    Public quantity As Integer
    <DBTypeString>
    Public note As String
    ''' <summary>
    ''' Declared VARCHAR(55), narrower than the 255 used for note.
    ''' </summary>
    <DBTypeString(iSize:=55)>
    Public entity_type As String
    <DBTypeInteger>
    Public entity_id As Integer
    <DBTypeBoolean>
    Public created_locally As Boolean
End Class
