' Builds and runs ADO.NET commands for SQL Server, MySQL or SQLite, as chosen by the DB_TYPES
' given to the constructor or SetConnString. Every query method funnels into Run, which opens and
' disposes a connection of its own when none is passed, or opens a closed caller connection and
' leaves it open. Run catches any exception into sErr and returns the method's failure value.
' Parameters from NewDbParameter are built for this object's type, so they belong with connections
' of that type. InsertRecord runs the insert and the provider's last-id query on one command.
Imports System.Data.SqlClient
Imports Mono.Data.Sqlite
Imports MySqlConnector

Namespace Utilities

    ''' <summary>
    ''' ADO.NET helper over one connection string and its DB_TYPES. Each call without a connection
    ''' opens and closes its own; a call given a connection (and transaction) runs on it. Calls that
    ''' take sErr return Nothing / -1 / False on failure with the message in sErr.
    ''' </summary>
    Partial Public Class cDb
        ''' <summary>
        ''' Set only through SetConnString; the type chooses both the connection class and the
        ''' parameter class.
        ''' </summary>
        Private m_sConn As String
        Private m_eType As DB_TYPES

        Public Sub New(sConn As String, eType As DB_TYPES)
            SetConnString(sConn, eType)
        End Sub

        ''' <summary>For settings that keep the type as text (a number or a name such as "SQL").</summary>
        Public Sub New(sConn As String, sType As String)
            SetConnString(sConn, GetDbConnNameType(sType))
        End Sub

        Public Sub SetConnString(sConn As String, eType As DB_TYPES)
            m_sConn = sConn
            m_eType = eType
        End Sub

        Public Sub SetConnString(sConn As String, sType As String)
            SetConnString(sConn, GetDbConnNameType(sType))
        End Sub

        Public Function GetDBType() As DB_TYPES
            Return m_eType
        End Function

        ''' <summary>The connection type as stored in settings/INI files: its number or its name.</summary>
        Public Shared Function GetDbConnNameType(oType As Object) As DB_TYPES
            ' Numeric text is cast straight to DB_TYPES, so "3" gives SqlCe, and a number outside
            ' the named members ends up treated as SQL Server by CreateDbConnection's Case Else.
            Dim sType As String = Models.modSafeCasts.NullToString(oType).Trim.ToUpperInvariant
            If IsNumeric(sType) Then Return CType(CInt(sType), DB_TYPES)
            Select Case sType
                Case "MYSQL", "MARIADB" : Return DB_TYPES.MYSQL
                Case "SQLITE" : Return DB_TYPES.Sqlite
                Case "SQLCE" : Return DB_TYPES.SqlCe
                ' Any name not listed, including empty text or "MSSQL", falls back to SQL Server.
                Case Else : Return DB_TYPES.SQLSERVER
            End Select
        End Function

        ''' <summary>A new, closed connection of this database's type.</summary>
        Public Function CreateDbConnection(ByRef sErr As String) As DbConnection
            ' A SqlCe type makes this throw NotSupportedException; TestConnection and Run catch
            ' that into sErr.
            Return CreateDbConnection(m_sConn, m_eType)
        End Function

        Private Shared Function CreateDbConnection(sConn As String, eType As DB_TYPES) As DbConnection
            Select Case eType
                Case DB_TYPES.MYSQL : Return New MySqlConnection(sConn)
                Case DB_TYPES.Sqlite : Return New SqliteConnection(sConn)
                Case DB_TYPES.SqlCe : Throw New NotSupportedException("SQL Server Compact is not available on this platform")
                Case Else : Return New SqlConnection(sConn)
            End Select
        End Function

        Public Function NewDbCommand(sSQL As String, conn As DbConnection, Optional trans As DbTransaction = Nothing) As DbCommand
            Dim cmd As DbCommand = conn.CreateCommand()
            cmd.CommandText = sSQL
            ' A command on a connection with an open transaction has to carry that transaction, so
            ' callers pass trans along with conn.
            If trans IsNot Nothing Then cmd.Transaction = trans
            Return cmd
        End Function

        Public Function NewDbParameter(sName As String, eType As DbType, oValue As Object) As DbParameter
            Dim p As DbParameter
            Select Case m_eType
                Case DB_TYPES.MYSQL : p = New MySqlParameter()
                Case DB_TYPES.Sqlite : p = New SqliteParameter()
                Case Else : p = New SqlParameter()
            End Select
            p.ParameterName = sName
            ' Mono's SQLite provider stores DateTime2 as culture text that it can't read back.
            p.DbType = If(m_eType = DB_TYPES.Sqlite AndAlso eType = DbType.DateTime2, DbType.DateTime, eType)
            ' Nothing becomes DBNull.Value so the parameter is sent as SQL NULL.
            p.Value = If(oValue, DBNull.Value)
            Return p
        End Function

        Public Shared Function UtcNowForDBInsert() As Date
            ' Keeps the UTC clock ticks but marks the kind Unspecified, so nothing keyed on
            ' DateTimeKind converts the value to local time before it is stored.
            Return New Date(Date.UtcNow.Ticks, DateTimeKind.Unspecified)
        End Function

        Public Function SQL_LAST_INSERTED_IDENTITY() As String
            Return SQL_LAST_INSERTED_IDENTITY(m_eType)
        End Function

        ''' <summary>The query that returns the id of the last row inserted on the same connection.</summary>
        Public Shared Function SQL_LAST_INSERTED_IDENTITY(eType As DB_TYPES) As String
            Select Case eType
                Case DB_TYPES.MYSQL : Return "SELECT LAST_INSERT_ID()"
                Case DB_TYPES.Sqlite : Return "SELECT last_insert_rowid()"
                ' All three queries report the last id on the current connection, which is why
                ' InsertRecord runs this on the insert's own command.
                Case Else : Return "SELECT @@IDENTITY"
            End Select
        End Function

        Public Function TestConnection(ByRef sErr As String) As Boolean
            Try
                ' Opening and disposing proves the string, provider and server together; any
                ' failure, including SqlCe, lands in sErr.
                Using conn As DbConnection = CreateDbConnection(sErr)
                    conn.Open()
                End Using
                Return True
            Catch ex As Exception
                sErr = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Runs fn on conn (or on a connection of its own, opened on sConn or this object's
        ''' string, and closed afterwards) with a command holding sSQL and params.
        ''' </summary>
        Private Function Run(Of T)(sSQL As String, params As IEnumerable(Of DbParameter), sConn As String, conn As DbConnection, trans As DbTransaction, ByRef sErr As String, fn As Func(Of DbCommand, T), failValue As T) As T
            ' bOwn records whether Run created the connection, so Finally disposes only its own; a
            ' caller's connection stays open even when Run opened it below.
            Dim bOwn As Boolean = (conn Is Nothing)
            Dim cmd As DbCommand = Nothing
            Try
                If bOwn Then
                    conn = CreateDbConnection(If(String.IsNullOrEmpty(sConn), m_sConn, sConn), m_eType)
                    conn.Open()
                ElseIf conn.State = ConnectionState.Closed Then
                    conn.Open()
                End If
                cmd = NewDbCommand(sSQL, conn, trans)
                If params IsNot Nothing Then
                    For Each p In params
                        cmd.Parameters.Add(p)
                    Next
                End If
                ' fn runs inside the Try, so errors while executing or reading also go to sErr and
                ' yield failValue.
                Return fn(cmd)
            Catch ex As Exception
                sErr = ex.Message
                Return failValue
            Finally
                If cmd IsNot Nothing Then
                    ' Clearing detaches the caller's parameter objects from this command so they
                    ' can be added to another command afterwards.
                    cmd.Parameters.Clear()
                    cmd.Dispose()
                End If
                If bOwn AndAlso conn IsNot Nothing Then conn.Dispose()
            End Try
        End Function

        Private Shared Function FillTable(cmd As DbCommand) As DataTable
            Dim dt As New DataTable()
            Using rdr As DbDataReader = cmd.ExecuteReader()
                For i As Integer = 0 To rdr.FieldCount - 1
                    ' Repeated column names, as from a join, are renamed: a third "id" tries "id",
                    ' then "id1" (taken), then gets "id2", since DataTable column names must be
                    ' unique.
                    Dim sName As String = rdr.GetName(i), iNo As Integer = 1
                    Do While dt.Columns.Contains(sName)
                        sName = rdr.GetName(i) & iNo : iNo += 1
                    Loop
                    dt.Columns.Add(sName, If(rdr.GetFieldType(i), GetType(Object)))
                Next
                ' One buffer serves every row; Rows.Add copies its values into the new row.
                Dim values(rdr.FieldCount - 1) As Object
                Do While rdr.Read()
                    rdr.GetValues(values)
                    Try
                        dt.Rows.Add(values)
                    Catch ex As ArgumentException
                        ' SQLite may hand back a value of another type than its column declares.
                        For Each col As DataColumn In dt.Columns
                            col.DataType = GetType(Object)
                        Next
                        dt.Rows.Add(values)
                    End Try
                Loop
            End Using
            Return dt
        End Function

        Public Function GetDataTableBySQL(sSQL As String, Optional params As List(Of DbParameter) = Nothing) As DataTable
            ' No error text comes back from this overload; a failure shows only as Nothing.
            Return GetDataTableBySQL(sSQL, params, Nothing, Nothing, "")
        End Function

        Public Function GetDataTableBySQL(sSQL As String, conn As DbConnection, trans As DbTransaction, Optional ByRef sErr As String = "") As DataTable
            Return GetDataTableBySQL(sSQL, Nothing, conn, trans, sErr)
        End Function

        Public Function GetDataTableBySQL(sSQL As String, params As List(Of DbParameter), conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As DataTable
            Return Run(Of DataTable)(sSQL, params, "", conn, trans, sErr, AddressOf FillTable, Nothing)
        End Function

        Public Function GetDataRowsBySQL(sSQL As String, conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As DataRowCollection
            Dim dt As DataTable = GetDataTableBySQL(sSQL, Nothing, conn, trans, sErr)
            ' Nothing on failure, unlike an empty collection for a query that found no rows.
            Return If(dt Is Nothing, Nothing, dt.Rows)
        End Function

        Public Function ExecuteScalarQuery(sSQL As String, sConn As String, conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Object
            Return ExecuteScalarQuery(sSQL, Nothing, sConn, conn, trans, sErr)
        End Function

        Public Function ExecuteScalarQuery(sSQL As String, params As List(Of DbParameter), sConn As String, conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Object
            Return Run(Of Object)(sSQL, params, sConn, conn, trans, sErr, Function(cmd) cmd.ExecuteScalar(), Nothing)
        End Function

        ''' <summary>Rows affected, or -1 on failure.</summary>
        Public Function ExecuteNonQuery(sSQL As String, params As List(Of DbParameter), Optional ByRef sErr As String = "") As Integer
            ' Always runs on a connection of its own opened on this object's connection string.
            Return Run(Of Integer)(sSQL, params, "", Nothing, Nothing, sErr, Function(cmd) cmd.ExecuteNonQuery(), -1)
        End Function

        Public Function ExecuteNonQuery(sSQL As String, ByRef sErr As String, conn As DbConnection, trans As DbTransaction) As Integer
            Return Run(Of Integer)(sSQL, Nothing, "", conn, trans, sErr, Function(cmd) cmd.ExecuteNonQuery(), -1)
        End Function

        ''' <summary>
        ''' Inserts one row of lstFields = lstValues (as parameters) into sTable. iRecordCount gets the
        ''' rows inserted; with bGetNewId, iNewId gets the new row's id from the same connection.
        ''' </summary>
        Public Function InsertRecord(lstFields As List(Of String), lstValues As List(Of Object), sTable As String, ByRef iRecordCount As Integer,
                                     conn As DbConnection, trans As DbTransaction, ByRef sErr As String, bGetNewId As Boolean, ByRef iNewId As Integer) As Boolean
            Dim lstNames As New List(Of String), params As New List(Of DbParameter)
            ' Values go as parameters @p0, @p1 and so on while field and table names are joined
            ' into the SQL text; fields {name, age} with values {"A", 5} on table t give "INSERT
            ' INTO t (name,age) VALUES (@p0,@p1)" with a String and an Int32 parameter. lstValues
            ' needs at least as many items as lstFields.
            For i As Integer = 0 To lstFields.Count - 1
                lstNames.Add("@p" & i)
                params.Add(NewDbParameter("@p" & i, DbTypeOf(lstValues(i)), lstValues(i)))
            Next
            Dim sSQL As String = "INSERT INTO " & sTable & " (" & String.Join(",", lstFields) & ") VALUES (" & String.Join(",", lstNames) & ")"
            Dim sLastId As String = SQL_LAST_INSERTED_IDENTITY()
            ' iId starts from the caller's value, and iNewId is overwritten only after success, so
            ' a failed insert leaves it unchanged.
            Dim iCount As Integer = -1, iId As Integer = iNewId
            Dim bOk As Boolean = Run(Of Boolean)(sSQL, params, "", conn, trans, sErr,
                Function(cmd)
                    iCount = cmd.ExecuteNonQuery()
                    If bGetNewId Then
                        ' The id query reuses the same command and connection as the insert so it
                        ' sees this row, and takes no parameters, hence the clear.
                        cmd.Parameters.Clear()
                        cmd.CommandText = sLastId
                        iId = CInt(cmd.ExecuteScalar())
                    End If
                    Return True
                End Function, False)
            ' Stays -1 when the insert failed or never ran.
            iRecordCount = iCount
            If bGetNewId AndAlso bOk Then iNewId = iId
            Return bOk
        End Function

        Private Shared Function DbTypeOf(oValue As Object) As DbType
            ' Nothing and DBNull are typed as String; NewDbParameter then sends DBNull.
            If oValue Is Nothing OrElse TypeOf oValue Is DBNull Then Return DbType.String
            Select Case Type.GetTypeCode(oValue.GetType())
                Case TypeCode.Boolean : Return DbType.Boolean
                ' Byte and Int16 widen to Int32 and Single to Double; Guid and Byte() are tested
                ' after the Select because they have no TypeCode of their own.
                Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32 : Return DbType.Int32
                Case TypeCode.Int64 : Return DbType.Int64
                Case TypeCode.Single, TypeCode.Double : Return DbType.Double
                Case TypeCode.Decimal : Return DbType.Decimal
                Case TypeCode.DateTime : Return DbType.DateTime
                Case TypeCode.String : Return DbType.String
            End Select
            If TypeOf oValue Is Guid Then Return DbType.Guid
            If TypeOf oValue Is Byte() Then Return DbType.Binary
            ' Any other type is left to the provider as Object.
            Return DbType.Object
        End Function

    End Class

End Namespace
