''' <summary>
''' Describes the items table. Each item refers to a parent, a catalog item, a department and a
''' vendor through integer columns, and its type and status are also stored as integers. The three
''' flags carry no bDefault, so they become nullable columns with no default. next_inspection_date
''' is a DATETIME2 column on SQL Server and a TICKS column on SQLite. The twenty fields ncudf1 to
''' ncudf20 each become a VARCHAR(255) column, because DBTypeString without iSize falls back to 255.
''' </summary>
Public Class ItemsTable
    Inherits GenericTable

    Public Overrides Function getTableName() As String
        Return "items"
    End Function
    <DBTypeInteger>
    Public parent_id As Integer
    <DBTypeInteger>
    Public catalog_item_id As Integer
    <DBTypeString>
    Public description As String
    <DBTypeString>
    Public stock_no As String
    <DBTypeString>
    Public alternate_stock_no As String
    <DBTypeString>
    Public serial_number As String
    <DBTypeInteger>
    Public item_type As Integer
    <DBTypeBoolean>
    Public created_locally As Boolean
    <DBTypeBoolean>
    Public is_container As Boolean
    <DBTypeInteger>
    Public department_id As Integer
    <DBTypeInteger>
    Public vendor_id As Integer
    <DBTypeString>
    Public vendor_part_no As String
    <DBTypeDateTime>
    Public next_inspection_date As DateTime
    <DBTypeBoolean>
    Public rented As Boolean
    <DBTypeInteger>
    Public status As Integer
    <DBTypeString>
    Public ncudf1 As String
    <DBTypeString>
    Public ncudf2 As String
    <DBTypeString>
    Public ncudf3 As String
    <DBTypeString>
    Public ncudf4 As String
    <DBTypeString>
    Public ncudf5 As String
    <DBTypeString>
    Public ncudf6 As String
    <DBTypeString>
    Public ncudf7 As String
    <DBTypeString>
    Public ncudf8 As String
    <DBTypeString>
    Public ncudf9 As String
    <DBTypeString>
    Public ncudf10 As String
    <DBTypeString>
    Public ncudf11 As String
    <DBTypeString>
    Public ncudf12 As String
    <DBTypeString>
    Public ncudf13 As String
    <DBTypeString>
    Public ncudf14 As String
    <DBTypeString>
    Public ncudf15 As String
    <DBTypeString>
    Public ncudf16 As String
    <DBTypeString>
    Public ncudf17 As String
    <DBTypeString>
    Public ncudf18 As String
    <DBTypeString>
    Public ncudf19 As String
    <DBTypeString>
    Public ncudf20 As String
End Class
