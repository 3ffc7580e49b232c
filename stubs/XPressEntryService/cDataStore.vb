' Stands in for the XPressEntry service's database layer (the service is not rebuilt): keeps the data objects of
' Ralvaria.Models in SQLite, one table a type (users, badges, readers, ...), one column a DataMember of the class.
' Tables and columns missing from the schema are added at first use; a delete sets deleted_at.
Imports System.Data.Common
Imports System.Reflection
Imports System.Runtime.Serialization

''' <summary>
''' Maps each model class to a table: TableOf drops the class name's last four characters, puts
''' underscores between camel-case words, lower-cases and pluralises, so BadgeActivityData gives
''' badge_activities. Members gathers the DataMember fields and properties of simple types up the
''' base-class chain, and on its first call for a type creates the table and adds missing columns
''' under the lock, then caches the list; Find, Count, Save and SetDeleted call it before their SQL.
''' Load converts each non-null column back to its member's type. Save inserts when id is below 1
''' and reads the new id as the table's largest id, else updates by id.
''' </summary>
Public Class cDataStore
    Public ReadOnly Db As cDb
    Private ReadOnly m_tables As New Dictionary(Of Type, List(Of MemberInfo))
    Private ReadOnly m_lock As New Object

    Public Sub New(sConn As String, lstSchemaFiles As IEnumerable(Of String))
        Db = New cDb(sConn, DB_TYPES.Sqlite)
        For Each sFile In lstSchemaFiles
            For Each sStmt In File.ReadAllText(sFile).Split(";"c).Where(Function(s) s.Trim() <> "")
                Db.ExecuteNonQuery(sStmt, Nothing)
            Next
        Next
    End Sub

    ''' <summary>The class of an ApplicationDataTypes member: the Ralvaria.Models type (or another loaded one) of that name.</summary>
    Public Shared Function TypeOfData(t As ApplicationDataTypes) As Type
        For Each sName In [Enum].GetNames(GetType(ApplicationDataTypes)).Where(Function(n) [Enum].Parse(GetType(ApplicationDataTypes), n).Equals(t))
            For Each a In AppDomain.CurrentDomain.GetAssemblies()
                Dim found = a.GetTypes().FirstOrDefault(Function(x) x.Name = sName AndAlso GetType(BaseData).IsAssignableFrom(x))
                If found IsNot Nothing Then Return found
            Next
        Next
        Return Nothing
    End Function

    Public Shared Function TableOf(t As Type) As String
        If t.Name = "OAuthConfigData" Then Return "oauth_providers"
        Dim s = Text.RegularExpressions.Regex.Replace(t.Name.Substring(0, t.Name.Length - 4), "([a-z0-9])([A-Z])", "$1_$2").ToLower()
        Return If(s.EndsWith("y"), s.Substring(0, s.Length - 1) & "ies", s & "s")
    End Function

    ''' <summary>The DataMember fields and properties of the class; the table gets a column for each.</summary>
    Private Function Members(t As Type) As List(Of MemberInfo)
        SyncLock m_lock
            If m_tables.ContainsKey(t) Then Return m_tables(t)
            Dim lst As New List(Of MemberInfo)
            Dim x = t
            Do While x IsNot Nothing AndAlso x IsNot GetType(Object)
                For Each m In x.GetMembers(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                    If (TypeOf m Is FieldInfo OrElse TypeOf m Is PropertyInfo) AndAlso m.IsDefined(GetType(DataMemberAttribute), False) AndAlso IsColumnType(MemberType(m)) Then lst.Add(m)
                Next
                x = x.BaseType
            Loop
            Dim sTable = TableOf(t)
            Db.ExecuteNonQuery($"CREATE TABLE IF NOT EXISTS {sTable} (id INTEGER PRIMARY KEY AUTOINCREMENT, external_id TEXT, created_at DATETIME, updated_at DATETIME, deleted_at DATETIME)", Nothing)
            Dim cols = Db.GetDataTableBySQL($"PRAGMA table_info({sTable})").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("name")).ToLower()).ToList()
            For Each m In lst.Where(Function(mm) Not cols.Contains(mm.Name.ToLower()))
                Db.ExecuteNonQuery($"ALTER TABLE {sTable} ADD COLUMN {m.Name}", Nothing)
            Next
            m_tables(t) = lst
            Return lst
        End SyncLock
    End Function

    Private Shared Function MemberType(m As MemberInfo) As Type
        Return If(TypeOf m Is FieldInfo, CType(m, FieldInfo).FieldType, CType(m, PropertyInfo).PropertyType)
    End Function

    Private Shared Function IsColumnType(t As Type) As Boolean
        t = If(Nullable.GetUnderlyingType(t), t)
        Return t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String) OrElse t Is GetType(Date) OrElse t Is GetType(Decimal) OrElse t Is GetType(Guid)
    End Function

    Private Function Load(t As Type, dr As DataRow) As BaseData
        Dim o = CType(Activator.CreateInstance(t), BaseData)
        For Each m In Members(t)
            If Not dr.Table.Columns.Contains(m.Name) OrElse dr.IsNull(m.Name) Then Continue For
            Dim mt = If(Nullable.GetUnderlyingType(MemberType(m)), MemberType(m))
            Dim v As Object = dr(m.Name)
            v = If(mt.IsEnum, [Enum].ToObject(mt, Convert.ToInt64(v)), If(mt Is GetType(Guid), New Guid(v.ToString()), Convert.ChangeType(v, mt)))
            If TypeOf m Is FieldInfo Then CType(m, FieldInfo).SetValue(o, v) Else CType(m, PropertyInfo).SetValue(o, v)
        Next
        Return o
    End Function

    ' The objects of the class from its table (or sTable) that match sFilters (" WHERE ..."; lstParams for its other values).
    Public Function Find(t As Type, sFilters As String, iLimit As Integer, iOffset As Integer, sOrder As String, sFilterValue As String, ByRef sErr As String, Optional sTable As String = Nothing, Optional lstParams As List(Of DbParameter) = Nothing) As List(Of BaseData)
        Members(t)
        Dim sSql = $"SELECT * FROM {If(sTable, TableOf(t))} {sFilters}" & If(String.IsNullOrWhiteSpace(sOrder), "", " ORDER BY " & sOrder) & " LIMIT @limit OFFSET @offset"
        Dim prms = FilterParams(sFilterValue, lstParams)
        prms.Add(Db.NewDbParameter("@limit", DbType.Int32, iLimit))
        prms.Add(Db.NewDbParameter("@offset", DbType.Int32, Math.Max(iOffset, 0)))
        Dim dt = Db.GetDataTableBySQL(sSql, prms, Nothing, Nothing, sErr)
        If dt Is Nothing Then Return Nothing
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) Load(t, r)).ToList()
    End Function

    Public Function Find(Of T As BaseData)(Optional sFilters As String = " WHERE deleted_at IS NULL") As List(Of T)
        Return Find(GetType(T), sFilters, -1, 0, "id", "", "").Cast(Of T).ToList()
    End Function

    Public Function GetById(t As Type, iID As Integer) As BaseData
        Return Find(t, " WHERE id = @id", 1, 0, "", "", "", Nothing, IdParams(iID)).FirstOrDefault()
    End Function

    Public Function Count(t As Type, sField As String, sFilters As String, sFilterValue As String, ByRef sErr As String, Optional lstParams As List(Of DbParameter) = Nothing) As Integer
        Members(t)
        Dim sSql = $"SELECT COUNT({If(String.IsNullOrWhiteSpace(sField), "*", sField)}) FROM {TableOf(t)} {sFilters}"
        Return NullToInteger(Db.ExecuteScalarQuery(sSql, FilterParams(sFilterValue, lstParams), "", Nothing, Nothing, sErr))
    End Function

    ''' <summary>sFilterValue is bound to @filter_value, for filters that name it, beside the other parameters given.</summary>
    Private Function FilterParams(sFilterValue As String, lstParams As List(Of DbParameter)) As List(Of DbParameter)
        Dim prms As New List(Of DbParameter) From {Db.NewDbParameter("@filter_value", DbType.String, If(sFilterValue, ""))}
        If lstParams IsNot Nothing Then prms.AddRange(lstParams)
        Return prms
    End Function

    ''' <summary>A row's id as @id.</summary>
    Public Function IdParams(iID As Integer) As List(Of DbParameter)
        Return New List(Of DbParameter) From {Db.NewDbParameter("@id", DbType.Int32, iID)}
    End Function

    ''' <summary>Inserts the object (id &lt; 1; its new id is set on it) or updates its row.</summary>
    Public Function Save(o As BaseData, ByRef sErr As String) As Boolean
        Dim t = o.GetType()
        Dim lst = Members(t).Where(Function(m) m.Name <> "id").ToList()
        Dim prms = lst.Select(Function(m) Db.NewDbParameter("@" & m.Name, DbType.Object, If(If(TypeOf m Is FieldInfo, CType(m, FieldInfo).GetValue(o), CType(m, PropertyInfo).GetValue(o)), DBNull.Value))).ToList()
        prms.Add(Db.NewDbParameter("@now", DbType.DateTime, cDb.UtcNowForDBInsert()))
        Dim sSql As String
        If o.id < 1 Then
            sSql = $"INSERT INTO {TableOf(t)} ({String.Join(", ", lst.Select(Function(m) m.Name).Concat({"created_at", "updated_at"}))}) VALUES ({String.Join(", ", lst.Select(Function(m) "@" & m.Name).Concat({"@now", "@now"}))})"
        Else
            prms.AddRange(IdParams(o.id))
            sSql = $"UPDATE {TableOf(t)} SET {String.Join(", ", lst.Select(Function(m) m.Name & " = @" & m.Name).Concat({"updated_at = @now"}))} WHERE id = @id"
        End If
        SyncLock m_lock
            If Db.ExecuteNonQuery(sSql, prms, sErr) < 1 Then
                If sErr = "" Then sErr = $"{o.GetSingularName()} {o.id} not found"
                Return False
            End If
            If o.id < 1 Then o.id = NullToInteger(Db.ExecuteScalarQuery($"SELECT MAX(id) FROM {TableOf(t)}", "", Nothing, Nothing, sErr))
        End SyncLock
        Return True
    End Function

    ''' <summary>Marks the row deleted (or, bDeleted False, restores it).</summary>
    Public Function SetDeleted(t As Type, iID As Integer, bDeleted As Boolean, ByRef sErr As String) As Boolean
        Members(t)
        Dim prms As New List(Of DbParameter) From {Db.NewDbParameter("@d", DbType.DateTime, If(bDeleted, CObj(cDb.UtcNowForDBInsert()), DBNull.Value)), Db.NewDbParameter("@id", DbType.Int32, iID)}
        If Db.ExecuteNonQuery($"UPDATE {TableOf(t)} SET deleted_at = @d WHERE id = @id", prms, sErr) < 1 Then
            If sErr = "" Then sErr = $"{t.Name} {iID} not found"
            Return False
        End If
        Return True
    End Function
End Class
