''' <summary>
''' Every local table, one public field each; cSyncDB.GetTables reads these fields.
''' </summary>
Public Class cAllTables
    ''' <summary>
    ''' Each field is initialised when a cAllTables is constructed, so every instance builds its own
    ''' fresh set of table objects. A new local table needs its own public field here to be found.
    ''' The field name need not match the name its table reports.
    ''' </summary>
    Public ActivityQueue As New ActivityQueueTable
    Public BadgeTypes As New BadgeTypesTable
    Public Badges As New BadgesTable
    Public CatalogItemsPictures As New CatalogItemsPicturesTable
    Public CatalogItems As New CatalogItemsTable
    Public Categories As New CategoriesTable
    Public ClientSettings As New ClientSettingsTable
    Public Companies As New CompaniesTable
    Public IssuedItems As New IssuedItemsTable
    Public ItemStatuses As New ItemStatusesTable
    Public ItemsPictures As New ItemsPicturesTable
    Public Items As New ItemsTable
    Public ItemsZones As New ItemsZonesTable
    Public Jobs As New JobsTable
    ''' <summary>
    ''' LoginsNtids and Logins are separate fields, each holding its own object, just as each
    ''' picture table sits in a field beside its parent table's.
    ''' </summary>
    Public LoginsNtids As New LoginsNtidsTable
    Public Logins As New LoginsTable
    Public MapViewObjects As New MapViewObjectsTable
    Public MapViewSummaries As New MapViewSummariesTable
    Public MapViews As New MapViewsTable
    Public Maps As New MapsTable
    Public MusterActivities As New MusterActivitiesTable
    Public MusterSitesMonitoredZones As New MusterSitesMonitoredZonesTable
    Public MusterSitesMusterToZones As New MusterSitesMusterToZonesTable
    Public MusterSites As New MusterSitesTable
    Public ReaderLocations As New ReaderLocationsTable
    Public ReaderProfiles As New ReaderProfilesTable
    Public Readers As New ReadersTable
    Public Roles As New RolesTable
    Public Settings As New SettingsTable
    Public Udfs As New UdfsTable
    Public UsersLastZone As New UsersLastZoneTable
    Public UsersPictures As New UsersPicturesTable
    Public Users As New UsersTable
    Public UsersUdfs As New UsersUdfsTable
    Public Versions As New VersionsTable
    Public Zones As New ZonesTable
End Class
