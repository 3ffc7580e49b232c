''' <summary>
''' Result shapes for IOAuthProvider's group lookups: UserGroupsResult for one user's groups,
''' AllGroupsResult for the provider's groups.
''' </summary>
Public Class UserGroupsResult
    Public Property Success As Boolean
    Public Property ErrorMessage As String
    Public Property Groups As List(Of ExternalGroup)
End Class

Public Class AllGroupsResult
    Public Property Success As Boolean
    Public Property ErrorMessage As String
    Public Property Groups As List(Of ExternalGroup)
End Class
