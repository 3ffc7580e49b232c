' Keeps a database connection configured from a global INI file and brings that database's schema
' up to the version the subclass declares. A caller builds it with the INI path and then calls
' SetTablesAndLoadDBIfAvailable, which reads the connection string and type and opens a test
' connection. After that load, m_db stays set only when the open succeeded. ChangeDatabase lets
' the user pick new settings through a dialog and rewrites the INI. InitializeDatabase then reads
' the db_version row from the settings table and either creates every enabled table or runs the
' subclass's numbered migrations and rebuilds tables whose version attribute has risen, finally
' storing the new version; on SQL Server each table's version is also kept as an extended
' property.
Imports System.Reflection
Imports System.Windows.Forms
Imports Ralvaria.Utilities

Public MustInherit Class cSyncDB
    ''' <summary>
    ''' The subclass supplies the connection types it accepts; ChangeDatabase resets a stored type
    ''' that is not in this list and hands the list to the dialog.
    ''' </summary>
    Protected MustOverride ReadOnly Property SupportedDBTypes As List(Of DB_TYPES)
    ''' <summary>
    ''' GetTables reads every public instance field of this object by reflection and casts each one
    ''' to GenericTable, so every such field must hold a non-null GenericTable.
    ''' </summary>
    Protected m_AllTables As New cAllTables

    ''' <summary>
    ''' Only LoadDatabaseIfAvailable sets this; ChangeDatabase builds a new cDb without touching it.
    ''' </summary>
    Private m_bDBConnected As Boolean = False
    Public ReadOnly Property DB_CONNECTED As Boolean
        Get
            Return m_bDBConnected
        End Get
    End Property
    Protected m_db As cDb = Nothing
    Private m_sConn As String = ""
    Public ReadOnly Property ConnectionString As String
        Get
            Return m_sConn
        End Get
    End Property
    ''' <summary>
    ''' A value of -1 means no connection type is known: loading skips the database, and
    ''' ChangeDatabase may substitute a default type.
    ''' </summary>
    Private m_iConnType As Int32 = -1
    Public ReadOnly Property ConnectionType As Int32
        Get
            Return m_iConnType
        End Get
    End Property
    Private m_sPath As String = ""
    Public ReadOnly Property INIPath As String
        Get
            Return m_sPath
        End Get
    End Property
    Public Sub New(sPath As String)
        m_sPath = sPath
    End Sub
    ''' <summary>
    ''' When the INI values cannot be loaded, the previous settings stay (-1 and empty by default)
    ''' and no connection is tried. sErr may be overwritten by the connection attempt.
    ''' </summary>
    Public Sub SetTablesAndLoadDBIfAvailable(ByRef sErr As String)
        Dim ht As Hashtable = LoadGlobalINIValuesIntoHT(m_sPath, sErr)
        If ht IsNot Nothing Then
            m_sConn = CStr(ht("ConnectionString"))
            m_iConnType = CInt(ht("ConnectionType"))
        End If

        If m_iConnType <> -1 AndAlso Not String.IsNullOrEmpty(m_sConn) Then
            LoadDatabaseIfAvailable(sErr)
        End If
    End Sub
    ''' <summary>
    ''' True returns only the enabled tables and False only the disabled ones, so the two calls
    ''' split the fields between them. The result is never Nothing; with no matches it is an empty
    ''' list.
    ''' </summary>
    Public Function GetTables(bEnabled As Boolean) As List(Of GenericTable)
        Dim lst As New List(Of GenericTable)
        Dim fields() As FieldInfo = m_AllTables.GetType().GetFields(BindingFlags.Instance Or BindingFlags.Public)
        For Each fld As FieldInfo In fields
            Dim table As GenericTable = CType(fld.GetValue(m_AllTables), GenericTable)
            If bEnabled AndAlso table.IsEnabled Then
                lst.Add(table)
            ElseIf Not bEnabled AndAlso Not table.IsEnabled Then
                lst.Add(table)
            End If
        Next

        Return lst
    End Function

    Public Function GetDb() As cDb
        Return m_db
    End Function
    ''' <summary>
    ''' Builds a cDb without opening a connection, so, unlike loading, it neither verifies the
    ''' settings nor updates DB_CONNECTED.
    ''' </summary>
    Private Sub SetDb(sConn As String, iConnType As Int32)
        m_db = New cDb(sConn, cDb.GetDbConnNameType(iConnType))
    End Sub
    ''' <summary>
    ''' Opens one connection and closes it straight away, purely as a reachability test. m_db is
    ''' kept only when the open succeeded; otherwise it is cleared and sErr carries the exception
    ''' message.
    ''' </summary>
    Private Sub LoadDatabaseIfAvailable(ByRef sErr As String)
        If Not String.IsNullOrEmpty(m_sConn) Then
            m_db = New cDb(m_sConn, cDb.GetDbConnNameType(m_iConnType))
            Dim conn As System.Data.Common.DbConnection = Nothing

            Try
                conn = m_db.CreateDbConnection(sErr)
                conn.Open()
                m_bDBConnected = True
            Catch ex As Exception
                m_bDBConnected = False
                sErr = "Failed to open Database:  " & ex.Message
            Finally
                If conn IsNot Nothing Then
                    If conn.State <> ConnectionState.Closed Then
                        conn.Close()
                        conn.Dispose()
                    End If
                    conn = Nothing
                End If
            End Try
        End If

        If Not m_bDBConnected Then
            m_db = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Returns False only when the user cancels the dialog. For example, a stored type outside
    ''' SupportedDBTypes with iDefaultDBType SQLSERVER opens the dialog preset to SQLSERVER.
    ''' </summary>
    Public Function ChangeDatabase(ByRef sErr As String, Optional iDefaultDBType As DB_TYPES = -1) As Boolean
        Dim bResult As Boolean = True

        If Not SupportedDBTypes.Contains(m_iConnType) Then
            m_iConnType = -1
        End If

        If m_iConnType = -1 AndAlso iDefaultDBType <> -1 Then
            m_iConnType = iDefaultDBType
        End If

        objDBInfo.SupportedDBTypes = SupportedDBTypes
        ' After OK, the current m_sConn and m_iConnType are used to build the new cDb and are
        ' written to the INI.
        Dim res As DialogResult = objDBInfo.ShowSetDialogInfo(m_sConn, m_iConnType)
        If res = DialogResult.OK Then
            SetDb(m_sConn, m_iConnType)
            CreateAndSaveGlobalINIIfNotExists(True, GetGlobalINIText(), sErr)
        Else
            bResult = False
        End If

        Return bResult
    End Function
    Private Function GetGlobalINIText() As String
        ' The type comes first and the connection string second; for example, type 2 with
        ' "Server=x" gives "2,Server=x".
        Return m_iConnType & "," & m_sConn
    End Function
    ''' <summary>
    ''' m_db must already be set, because the create and migrate path queries it directly.
    ''' </summary>
    Public Function InitializeDatabase(ByRef sErr As String) As Boolean
        Dim bResult As Boolean = False

        Dim tables As List(Of GenericTable) = GetTables(True)
        If tables IsNot Nothing Then
            bResult = CreateDatabaseTablesAndMigrate(sErr)
        Else
            bResult = False
            sErr = "System Must Override GetGenericTables"
        End If

        Return bResult
    End Function
    ''' <summary>
    ''' A settings query that returns Nothing is taken to mean the settings table is absent, and
    ''' every enabled table is created in one batch. A table that exists, with or without the row,
    ''' instead runs migrations from the stored version and then rebuilds tables. An already current
    ''' database returns True without writing anything. On success the db_version row is updated or
    ''' inserted with GetMigrationVersion.
    ''' </summary>
    Private Function CreateDatabaseTablesAndMigrate(ByRef sErr As String) As Boolean
        Dim bResult As Boolean
        Dim iDBVersion As Int32 = -1
        Dim bDBVersionExists As Boolean = False
        Dim bSetInitialDBVersion As Boolean = False

        Dim sSQL As String = "SELECT value FROM settings WHERE name = 'db_version'"
        Dim dtSettings As DataTable = m_db.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
        If dtSettings IsNot Nothing Then
            If dtSettings.Rows.Count > 0 Then
                ' A null or non-numeric value becomes -1, so migrations then start at number 0;
                ' with no row they start at 1.
                iDBVersion = NullToInteger(dtSettings.Rows(0)("value"), -1)
                bDBVersionExists = True
            Else
                iDBVersion = 0
            End If

            ' For example, stored version 3 with GetMigrationVersion 5 runs migrations 4 and 5 and
            ' then checks each enabled table for a rebuild.
            If iDBVersion < GetMigrationVersion() Then
                bResult = MigrateDatabaseIfNeeded(iDBVersion, sErr)
                If bResult Then
                    For Each tbl In GetTables(True)
                        Dim sTableName As String = tbl.getTableName
                        Dim iTableCreationDBVersion As Int32 = 0
                        Dim iTableCurrentDBVersion As Int32 = 0
                        Dim attr As DBTableVersion = CType(Attribute.GetCustomAttribute(tbl.GetType, GetType(DBTableVersion)), DBTableVersion)
                        ' A table whose attribute version exceeds its stored version is dropped
                        ' and recreated, losing its rows. Off SQL Server the stored version stays
                        ' 0, so any table versioned above 0 is rebuilt on every upgrade run. On
                        ' SQL Server a missing property (-1) counts as 0, since tables versioned 0
                        ' are never stamped.
                        If attr IsNot Nothing Then
                            iTableCreationDBVersion = attr.iTableVersion
                            If m_db.GetDBType = DB_TYPES.SQLSERVER Then
                                iTableCurrentDBVersion = Math.Max(0, GetExtendedPropertyDBVersion(sTableName, Nothing, Nothing))
                            End If

                            If iTableCreationDBVersion > iTableCurrentDBVersion Then
                                ' Closing brackets in the name are doubled, so the whole name
                                ' stays inside one bracketed identifier.
                                Dim sDropSQL As String = "DROP TABLE [" & Replace(sTableName, "]", "]]") & "]"
                                Dim sCreateTableSQL As String = tbl.BuildCreateTableStatement(m_db.GetDBType())
                                ' The drop's result is not checked, so a table that does not yet
                                ' exist still goes on to be created.
                                m_db.ExecuteNonQuery(sDropSQL, "", Nothing, Nothing)
                                SetTableVersion(sTableName, "", m_db, Nothing, Nothing)
                                bResult = (m_db.ExecuteNonQuery(sCreateTableSQL, sErr, Nothing, Nothing) >= 0)

                                If bResult AndAlso m_db.GetDBType() = DB_TYPES.SQLSERVER Then
                                    'keep track of the version of the table we added to our database
                                    AddOrUpdateExtendedPropertyDBVersion(sTableName, iTableCreationDBVersion, Nothing, Nothing)
                                End If
                                ' A failed recreate ends the run, so no later success hides it and the
                                ' version row is not bumped.
                                If Not bResult Then Exit For
                            End If
                        End If
                    Next
                End If
            Else
                Return True
            End If

        Else
            Dim lstTables As List(Of GenericTable) = GetTables(True)

            Dim sCreateTableSQL As String = ""
            For Each tbl In lstTables
                ' The statements are joined with no separator, so each BuildCreateTableStatement
                ' output has to run correctly when placed directly after the previous one.
                sCreateTableSQL += tbl.BuildCreateTableStatement(m_db.GetDBType)
            Next

            bResult = (m_db.ExecuteNonQuery(sCreateTableSQL, sErr, Nothing, Nothing) >= 0)

            If bResult Then
                'Set the default extended properties
                For Each tbl In lstTables
                    Dim sTableName As String = tbl.getTableName
                    Dim iTableVersion As Int32 = 0
                    Dim attr As DBTableVersion = CType(Attribute.GetCustomAttribute(tbl.GetType, GetType(DBTableVersion)), DBTableVersion)
                    If attr IsNot Nothing Then
                        iTableVersion = attr.iTableVersion
                    End If

                    ' Tables at version 0 are left unstamped; reading such a table later yields
                    ' -1.
                    If iTableVersion > 0 AndAlso m_iConnType = DB_TYPES.SQLSERVER Then
                        AddOrUpdateExtendedPropertyDBVersion(sTableName, iTableVersion, Nothing, Nothing)

                    End If
                Next
            End If
        End If

        If bResult Then
            If bDBVersionExists Then
                ' The version write must affect at least one row (> 0), whereas the schema
                ' statements above accept 0.
                bResult = (m_db.ExecuteNonQuery("UPDATE settings SET value = " & GetMigrationVersion() & " WHERE name='db_version'", sErr, Nothing, Nothing) > 0)
            Else
                bResult = (m_db.ExecuteNonQuery("INSERT INTO settings(name, value) values('db_version', " & GetMigrationVersion() & ")", sErr, Nothing, Nothing) > 0)
            End If
        End If

        Return bResult
    End Function
    ''' <summary>
    ''' This is the highest migration number; the stored db_version is raised to it.
    ''' </summary>
    Protected MustOverride Function GetMigrationVersion() As Integer
    ''' <summary>
    ''' Called once per step, in ascending order, with the version being reached; returning False
    ''' stops any further migrations.
    ''' </summary>
    Protected MustOverride Function RunMigration(ByVal iDbVersion As Integer, ByRef sErr As String) As Boolean
    ''' <summary>
    ''' iDBVersion is ByRef and advances before each step, so after a failure it holds the failed
    ''' step number, which sErr also names.
    ''' </summary>
    Private Function MigrateDatabaseIfNeeded(ByRef iDBVersion As Int32, ByRef sErr As String) As Boolean
        Dim bResult As Boolean = True

        If GetMigrationVersion() >= 0 Then
        End If

        While iDBVersion < GetMigrationVersion()
            iDBVersion += 1
            bResult = RunMigration(iDBVersion, sErr)
            If Not bResult Then
                sErr = "Failed migration " & iDBVersion
                Return False
            End If
        End While

        Return bResult
    End Function
    ''' <summary>
    ''' Returns -1 when the property is absent, not numeric, or the query fails. It opens, and
    ''' afterwards closes, its own connection only when none is passed in. It queries dbo tables
    ''' through SQL Server's fn_listextendedproperty.
    ''' </summary>
    Private Function GetExtendedPropertyDBVersion(sTable As String, Optional conn As System.Data.Common.DbConnection = Nothing,
                               Optional trans As System.Data.Common.DbTransaction = Nothing) As Integer
        Dim bNeedsClose As Boolean = False
        Dim iVersion As Integer = -1

        Try
            If conn Is Nothing Then
                bNeedsClose = True
                conn = m_db.CreateDbConnection("")
                conn.Open()
            End If

            Dim cmd As System.Data.Common.DbCommand = conn.CreateCommand
            If trans IsNot Nothing Then
                cmd.Transaction = trans
            End If

            cmd.CommandText = "SELECT value FROM fn_listextendedproperty('DBVersion', N'Schema','dbo',N'Table', @sTable, default, default)"
            Dim prmTable As System.Data.Common.DbParameter = cmd.CreateParameter()
            prmTable.ParameterName = "@sTable"
            prmTable.Value = sTable
            cmd.Parameters.Add(prmTable)
            Dim sPropValue As String = ""
            ' With no property row, ExecuteScalar yields Nothing, and iVersion stays -1.
            sPropValue = cmd.ExecuteScalar

            If Not String.IsNullOrEmpty(sPropValue) Then
                Int32.TryParse(sPropValue, iVersion)
            End If

        Catch ex As Exception
            iVersion = -1
        Finally
            If bNeedsClose AndAlso conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        Return iVersion
    End Function
    ''' <summary>
    ''' Chooses add or update by first reading the current value on the same connection and
    ''' transaction. Errors inside the Try are caught and not reported, so the caller gets no
    ''' failure signal.
    ''' </summary>
    Public Sub AddOrUpdateExtendedPropertyDBVersion(sTable As String, propValue As String,
                               conn As System.Data.Common.DbConnection,
                               trans As System.Data.Common.DbTransaction)
        Dim bNeedsClose As Boolean = False

        If conn Is Nothing Then
            bNeedsClose = True
            conn = m_db.CreateDbConnection("")
            conn.Open()
        End If
        Dim cmd As System.Data.Common.DbCommand = conn.CreateCommand

        Try
            If trans IsNot Nothing Then
                cmd.Transaction = trans
            End If

            ' A failed read also returns a negative value, and in that case the add is attempted.
            If GetExtendedPropertyDBVersion(sTable, conn, trans) < 0 Then
                cmd.CommandText = "EXEC sp_addextendedproperty @name = N'DBVersion', @value = @propValue, @level0type=N'Schema',@level0name=N'dbo',@level1type=N'Table',@level1name=@sTable"
            Else
                cmd.CommandText = "EXEC sp_updateextendedproperty @name = N'DBVersion', @value = @propValue, @level0type=N'Schema',@level0name=N'dbo',@level1type=N'Table',@level1name=@sTable"
            End If

            Dim prmValue As System.Data.Common.DbParameter = cmd.CreateParameter()
            prmValue.ParameterName = "@propValue"
            prmValue.Value = propValue
            cmd.Parameters.Add(prmValue)
            Dim prmTable As System.Data.Common.DbParameter = cmd.CreateParameter()
            prmTable.ParameterName = "@sTable"
            prmTable.Value = sTable
            cmd.Parameters.Add(prmTable)

            cmd.ExecuteNonQuery()
        Catch ex As Exception
        Finally
            If bNeedsClose AndAlso conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try
    End Sub

End Class
