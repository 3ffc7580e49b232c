''' <summary>
''' Describes muster_sites_muster_to_zones, which pairs a muster_site_id with a zone_id. Both become
''' INT columns despite being String fields.
''' </summary>
Public Class MusterSitesMusterToZonesTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "muster_sites_muster_to_zones"
    End Function
    <DBTypeInteger>
    Public muster_site_id As String
    <DBTypeInteger>
    Public zone_id As String
End Class
