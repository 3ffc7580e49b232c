''' <summary>
''' Describes the muster_sites_monitored_zones table. Both String fields become INT columns because
''' of their attributes.
''' </summary>
Public Class MusterSitesMonitoredZonesTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "muster_sites_monitored_zones"
    End Function
    <DBTypeInteger>
    Public muster_site_id As String
    <DBTypeInteger>
    Public zone_id As String
End Class
