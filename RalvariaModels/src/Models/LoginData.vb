' Loads a logins row, reading only the columns the query returned. A narrow SELECT therefore
' leaves the other fields at their defaults: INVALID_ID for the ids, False for the flags and
' Nothing for the strings. new_password and update_password are never read from a row; only the
' sender of the object sets them.
Imports System.Runtime.Serialization

''' <summary>
''' A row of logins. new_password and update_password travel with the object only: they ask the
''' service to set (and hash) a new password when it stores the login.
''' </summary>
<DataContract>
Public Class LoginData
    Inherits BaseData

    <DataMember> Public username As String
    <DataMember> Public email As String
    <DataMember> Public password As String
    <DataMember> Public role_id As Integer = modSafeCasts.INVALID_ID
    <DataMember> Public user_id As Integer = modSafeCasts.INVALID_ID
    <DataMember> Public approved_by As Integer = modSafeCasts.INVALID_ID
    <DataMember> Public added_from As String
    <DataMember> Public is_revoked As Boolean
    <DataMember> Public is_denied As Boolean
    <DataMember> Public ldap_config_id As Integer = modSafeCasts.INVALID_ID
    <DataMember> Public ldap_info As String
    <DataMember> Public new_password As String
    <DataMember> Public update_password As Boolean

    Public Sub New()
    End Sub

    Public Sub New(dr As DataRow)
        Fill(dr)
    End Sub

    Public Overrides Sub Fill(dr As DataRow)
        MyBase.Fill(dr)
        ' Each column is tested first because dr(name) throws ArgumentException for a column the
        ' table lacks.
        Dim c = dr.Table.Columns
        If c.Contains("username") Then username = NullToString(dr("username"))
        If c.Contains("email") Then email = NullToString(dr("email"))
        ' password is whatever the column holds; a new one goes in new_password with
        ' update_password set.
        If c.Contains("password") Then password = NullToString(dr("password"))
        If c.Contains("role_id") Then role_id = NullToInteger(dr("role_id"))
        If c.Contains("user_id") Then user_id = NullToInteger(dr("user_id"))
        If c.Contains("approved_by") Then approved_by = NullToInteger(dr("approved_by"))
        If c.Contains("added_from") Then added_from = NullToString(dr("added_from"))
        If c.Contains("is_revoked") Then is_revoked = NullToBool(dr("is_revoked"))
        If c.Contains("is_denied") Then is_denied = NullToBool(dr("is_denied"))
        If c.Contains("ldap_config_id") Then ldap_config_id = NullToInteger(dr("ldap_config_id"))
        If c.Contains("ldap_info") Then ldap_info = NullToString(dr("ldap_info"))
    End Sub
End Class
