' Base for each table class here: a subclass names its table and declares public fields tagged
' with column-type attributes, and BuildCreateTableStatement reflects over those fields to emit a
' CREATE TABLE statement for SQL Server, SQL Server Compact or SQLite. GetAttValue reads the named
' attribute arguments, such as a string size or a boolean default. Every table inherits an id
' column and a deleted_at column, and IsEnabled and IsSyncTable are per-table flags that
' subclasses set in their constructors or override.
Imports System.Reflection
Imports Ralvaria.Utilities

Public MustInherit Class GenericTable
    ''' <summary>
    ''' Starts False, and the table classes that need it set it True in their constructors. It
    ''' carries no attribute, so BuildCreateTableStatement never turns it into a column.
    ''' </summary>
    Public IsEnabled As Boolean = False
    Protected Const TABLE_HELPER_PRIMARY_KEY As String = "int NOT NULL IDENTITY(1,1) PRIMARY KEY"
    Protected Const TABLE_HELPER_STRING As String = "VARCHAR(255)"
    Protected Const TABLE_HELPER_SHORT_STRING As String = "VARCHAR(55)"
    Protected Const TABLE_HELPER_INTEGER As String = "INTEGER"
    Protected Const TABLE_HELPER_DATETIME As String = "DATETIME2"
    Protected Const TABLE_HELPER_TEXT As String = "TEXT"
    Protected Const TABLE_HELPER_BOOLEAN As String = "BIT"
    Protected Const TABLE_CONSTRAINT As String = "NOT NULL"
    Protected Const TABLE_DEFAULT As String = "DEFAULT {0}" '{0} = default value

    ''' <summary>
    ''' Each subclass returns a literal name, which becomes the table name in the CREATE TABLE text.
    ''' </summary>
    Public MustOverride Function getTableName() As String

    ''' <summary>
    ''' The DBTypePrimaryKey attribute is never consulted; the builder skips this field by its name
    ''' "id" and writes the key definition itself.
    ''' </summary>
    <DBTypePrimaryKey>
    Public id As Integer
    ''' <summary>
    ''' Because every table inherits this field, each generated statement gets a deleted_at column,
    ''' DATETIME2 on SQL Server and TICKS on SQLite.
    ''' </summary>
    <DBTypeDateTime>
    Public deleted_at As DateTime
    ''' <summary>
    ''' Returns True by default; settings, versions, activity_queue and the two picture tables
    ''' override it to return False.
    ''' </summary>
    Public Overridable Function IsSyncTable() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Builds the statement from the public instance fields of the runtime subclass, inherited ones
    ''' included. Column order follows the order that reflection returns, which .NET does not
    ''' guarantee.
    ''' </summary>
    Public Function BuildCreateTableStatement(iConnType As DB_TYPES) As String
        Dim sRet As String = String.Format("CREATE TABLE {0} (", getTableName())
        If iConnType = DB_TYPES.SqlCe OrElse iConnType = DB_TYPES.SQLSERVER Then
            Dim t As Type = Me.GetType(), fields() As System.Reflection.FieldInfo = t.GetFields(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
            Dim sDBFields As String = ""
            sDBFields &= "id INT NOT NULL IDENTITY(1,1) PRIMARY KEY,"
            For Each field In fields
                'skip id
                If field.Name = "id" Then
                    Continue For
                End If
                Dim customAttributes As IList(Of CustomAttributeData) = field.GetCustomAttributesData()
                ' Fields without attributes, such as IsEnabled, are left out of the table.
                If customAttributes IsNot Nothing AndAlso customAttributes.Count > 0 Then
                    'only read the first item in the array since these should really only have 1 type
                    Dim customAttribute = customAttributes(0)
                    ' The attribute's class name selects the SQL type, and an attribute name not
                    ' listed below adds no column.
                    Dim sAttName As String = customAttribute.Constructor.DeclaringType.Name
                    Select Case sAttName
                        Case "DBTypeBoolean"
                            ' Example: bDefault:=False gives "False", CBool turns it into 0, and
                            ' the column becomes "[is_uhf] BIT NOT NULL DEFAULT 0". Without
                            ' bDefault the value is empty and the column stays nullable with no
                            ' default.
                            Dim sDefault As String = GetAttValue(customAttribute, "bDefault")
                            If Not String.IsNullOrEmpty(sDefault) Then
                                sDefault = " NOT NULL DEFAULT " & If(CBool(sDefault), "1", "0") 'True/false
                            End If
                            sDBFields &= "[" & field.Name & "] BIT" & sDefault & ", "
                        Case "DBTypeDateTime"
                            sDBFields &= "[" & field.Name & "] DATETIME2,"
                        Case "DBTypeInteger"
                            ' An iDefault argument would append " DEFAULT n"; without one, the
                            ' column is a nullable INT.
                            Dim sDefault As String = GetAttValue(customAttribute, "iDefault")
                            If Not String.IsNullOrEmpty(sDefault) Then
                                sDefault = " DEFAULT " & sDefault
                            End If
                            sDBFields &= "[" & field.Name & "] INT " & sDefault & ", "
                        Case "DBTypeString"
                            ' The 255 fallback applies when the attribute has no named arguments,
                            ' so a bare DBTypeString gives VARCHAR(255) and iSize:=55 gives
                            ' VARCHAR(55).
                            sDBFields &= "[" & field.Name & "] VARCHAR(" & GetAttValue(customAttribute, "iSize", 255) & "),"
                        Case "DBTypeText"
                            sDBFields &= "[" & field.Name & "] TEXT,"
                        Case "DBTypeImage"
                            sDBFields &= "[" & field.Name & "] IMAGE,"
                        Case "DBTypeDecimal"
                            sDBFields &= "[" & field.Name & "] DECIMAL,"
                    End Select
                End If
            Next
            sDBFields = sDBFields.Trim(","c)
            sRet &= sDBFields & ");" & vbNewLine & vbNewLine
        ElseIf iConnType = DB_TYPES.Sqlite Then
            Dim t As Type = Me.GetType(), fields() As System.Reflection.FieldInfo = t.GetFields(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
            Dim sDBFields As String = ""
            ' In SQLite an INTEGER PRIMARY KEY column is assigned row ids automatically, which
            ' takes the place of IDENTITY(1,1) above.
            sDBFields &= "id INTEGER PRIMARY KEY,"
            For Each field In fields
                'skip id
                If field.Name = "id" Then
                    Continue For
                End If
                Dim customAttributes As IList(Of CustomAttributeData) = field.GetCustomAttributesData()
                If customAttributes IsNot Nothing AndAlso customAttributes.Count > 0 Then
                    'only read the first item in the array since these should really only have 1 type
                    Dim customAttribute = customAttributes(0)
                    Dim sAttName As String = customAttribute.Constructor.DeclaringType.Name
                    Select Case sAttName
                        Case "DBTypeBoolean"
                            Dim sDefault As String = GetAttValue(customAttribute, "bDefault")
                            If Not String.IsNullOrEmpty(sDefault) Then
                                ' Unlike the SQL Server branch, the raw text is used as the
                                ' default, for example "is_uhf BOOLEAN NOT NULL DEFAULT False".
                                sDefault = " NOT NULL DEFAULT " & sDefault 'True/false
                            End If
                            sDBFields &= field.Name & " BOOLEAN" & sDefault & ", " 'literal true/false
                        Case "DBTypeDateTime"
                            ' TICKS is not a built-in SQLite type; SQLite accepts any type name
                            ' and gives this column NUMERIC affinity.
                            sDBFields &= field.Name & " TICKS,"
                        Case "DBTypeInteger"
                            Dim sDefault As String = GetAttValue(customAttribute, "iDefault")
                            If Not String.IsNullOrEmpty(sDefault) Then
                                sDefault = " DEFAULT " & sDefault
                            End If
                            sDBFields &= field.Name & " INTEGER " & sDefault & ", "
                        Case "DBTypeString"
                            sDBFields &= field.Name & " VARCHAR(" & GetAttValue(customAttribute, "iSize", 255) & "),"
                        Case "DBTypeText"
                            sDBFields &= field.Name & " TEXT,"
                        Case "DBTypeImage"
                            sDBFields &= field.Name & " BLOB,"
                        Case "DBTypeDecimal"
                            sDBFields &= field.Name & " DECIMAL,"
                    End Select
                End If
            Next
            sDBFields = sDBFields.Trim(","c)
            sRet &= sDBFields & ");" & vbNewLine & vbNewLine
        End If
        Return sRet
    End Function
    ''' <summary>
    ''' Returns the named argument sPropertyName as text, for example "False" for bDefault:=False or
    ''' "55" for iSize:=55. sDefault is returned only when the attribute has no named arguments at
    ''' all; if it has some but not this one, the result is an empty string. Positional constructor
    ''' arguments are never read.
    ''' </summary>
    Public Shared Function GetAttValue(a As CustomAttributeData, sPropertyName As String, Optional sDefault As String = "") As String
        Dim sRet As String = ""
        If a.NamedArguments.Count > 0 Then
            For Each pValue As CustomAttributeNamedArgument In a.NamedArguments
                If pValue.MemberName = sPropertyName Then
                    sRet = CStr(pValue.TypedValue.Value)
                    Exit For
                End If
            Next
        Else
            sRet = sDefault
        End If
        Return sRet
    End Function
End Class
