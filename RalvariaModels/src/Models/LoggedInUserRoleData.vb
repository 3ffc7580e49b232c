' Fills every public field from the same-named column of the login row by reflection, then, when
' asked, marks the password expired from its age. The accessors below read those fields. Each
' right is granted when is_admin is set or when its own flag is, while CanLogin needs all three
' blocking flags clear, admin or not. A column missing from the row leaves its field at the
' default set here.
Imports System.Runtime.Serialization

''' <summary>
''' A signed-in login with its role's rights and its client settings, read from the login SQL's
''' row (logins.id as id, name, roles.*, the client_settings columns). An admin has every right.
''' </summary>
<DataContract>
Partial Public Class LoggedInUserRoleData
    Inherits BaseData

    <DataMember> Public username As String = ""
    <DataMember> Public name As String = ""
    ''' <summary>
    ''' INVALID_ID stays when the row has no such column, since Fill only touches columns that are
    ''' present.
    ''' </summary>
    <DataMember> Public user_id As Integer = INVALID_ID
    <DataMember> Public role_id As Integer = INVALID_ID
    <DataMember> Public is_revoked As Boolean
    <DataMember> Public is_denied As Boolean
    <DataMember> Public expired As Boolean
    <DataMember> Public is_admin As Boolean
    <DataMember> Public can_view_records As Boolean
    <DataMember> Public can_edit_records As Boolean
    <DataMember> Public can_add_records As Boolean
    <DataMember> Public can_delete_records As Boolean
    <DataMember> Public can_enter_exit As Boolean
    <DataMember> Public can_print_badges As Boolean
    <DataMember> Public can_set_badge_status As Boolean
    <DataMember> Public allow_update_badge As Boolean
    <DataMember> Public startup_page As Integer = INVALID_ID
    <DataMember> Public activity_columns As String = ""
    <DataMember> Public enabled_pages As String = ""
    <DataMember> Public enabled_muster_sites As String = ""
    <DataMember> Public enabled_reports As String = ""
    <DataMember> Public enabled_bdfs As String = ""
    <DataMember> Public layout_locked As Boolean

    Public Sub New()
    End Sub

    Public Sub New(dr As DataRow)
        ' Passing 0 skips the expiry check, so expired stays False.
        Me.New(dr, 0)
    End Sub

    ''' <summary>iPasswordExpirationDays &gt; 0: the password expires that many days after pw_creation_date.</summary>
    Public Sub New(dr As DataRow, iPasswordExpirationDays As Integer)
        Fill(dr)
        ' Example, compared with Date.UtcNow: with 90 days and a creation 100 days ago, 100 is
        ' past 90, so expired is True; a creation 30 days ago gives False. A null date never
        ' expires.
        If iPasswordExpirationDays > 0 AndAlso dr.Table.Columns.Contains("pw_creation_date") Then
            Dim dtCreated As Date? = NullableToDate(dr("pw_creation_date"))
            expired = dtCreated.HasValue AndAlso dtCreated.Value.AddDays(iPasswordExpirationDays) < Date.UtcNow
        End If
    End Sub

    Public Overrides Sub Fill(dr As DataRow)
        MyBase.Fill(dr)
        ' GetFields returns the public fields, so adding a public field here makes Fill read a
        ' column of that name with no further code.
        For Each fld In GetType(LoggedInUserRoleData).GetFields()
            ' id is skipped so this loop never overwrites it, and expired is skipped so only the
            ' constructor's date check can set it.
            If fld.Name <> "id" AndAlso fld.Name <> "expired" AndAlso dr.Table.Columns.Contains(fld.Name) Then
                ' Case Else stores a string, so a field of any type other than Boolean, Integer or
                ' String needs its own Case.
                Select Case Type.GetTypeCode(fld.FieldType)
                    Case TypeCode.Boolean : fld.SetValue(Me, NullToBool(dr(fld.Name)))
                    Case TypeCode.Int32 : fld.SetValue(Me, NullToInteger(dr(fld.Name)))
                    Case Else : fld.SetValue(Me, NullToString(dr(fld.Name)))
                End Select
            End If
        Next
    End Sub

    Public Function GetName() As String
        Return name
    End Function
    Public Function LoginID() As Integer
        Return id
    End Function
    Public Function UserID() As Integer
        Return user_id
    End Function
    Public Function IsAdmin() As Boolean
        Return is_admin
    End Function
    Public Function IsRevoked() As Boolean
        Return is_revoked
    End Function
    Public Function IsDenied() As Boolean
        Return is_denied
    End Function
    Public Function CanLogin() As Boolean
        Return Not is_revoked AndAlso Not expired AndAlso Not is_denied
    End Function
    Public Function CanView() As Boolean
        Return is_admin OrElse can_view_records
    End Function
    Public Function CanEdit() As Boolean
        Return is_admin OrElse can_edit_records
    End Function
    Public Function CanEnterExit() As Boolean
        Return is_admin OrElse can_enter_exit
    End Function
    Public Function CanPrintBadges() As Boolean
        Return is_admin OrElse can_print_badges
    End Function
    Public Function CanSetBadgeStatus() As Boolean
        Return is_admin OrElse can_set_badge_status
    End Function
    Public Function CanAllowUpdateBadge() As Boolean
        Return is_admin OrElse allow_update_badge
    End Function
End Class
