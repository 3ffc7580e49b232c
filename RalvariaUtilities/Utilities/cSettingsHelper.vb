Imports Ralvaria.Models

Namespace Utilities
    ''' <summary>
    ''' Named values in the settings table (name, value). Without a database the default is used.
    ''' </summary>
    Public Class cSettingsHelper

        ''' <summary>The stored value of the setting, or oDefault when it is missing or can't be read.</summary>
        Public Shared Function LoadSettingFromDB(sName As String, oDefault As Object, db As cDb, Optional ByRef sErr As String = "") As Object
            If db Is Nothing Then Return oDefault
            Dim dt As DataTable = db.GetDataTableBySQL("SELECT value FROM settings WHERE name = @name", New List(Of DbParameter) From {db.NewDbParameter("@name", DbType.String, sName)}, Nothing, Nothing, sErr)
            If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)("value")) Then Return oDefault
            Return dt.Rows(0)("value")
        End Function

        ''' <summary>
        ''' The stored value of the setting; a missing setting is added with sDefault, which is returned.
        ''' </summary>
        Public Shared Function GetOrInsertSetting(db As cDb, sName As String, sDefault As String, sDescription As String, conn As DbConnection, trans As DbTransaction) As String
            If db Is Nothing Then Return sDefault
            Dim sErr As String = ""
            Dim prms As New List(Of DbParameter) From {db.NewDbParameter("@name", DbType.String, sName)}
            Dim dt As DataTable = db.GetDataTableBySQL("SELECT value FROM settings WHERE name = @name", prms, conn, trans, sErr)
            If dt Is Nothing Then Return sDefault
            If dt.Rows.Count > 0 Then Return NullToString(dt.Rows(0)("value"), sDefault)
            db.ExecuteNonQuery("INSERT INTO settings (name, value) VALUES (@name, @value)", New List(Of DbParameter) From {db.NewDbParameter("@name", DbType.String, sName), db.NewDbParameter("@value", DbType.String, sDefault)}, sErr)
            Return sDefault
        End Function

    End Class
End Namespace
