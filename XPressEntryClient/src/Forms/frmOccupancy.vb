' The Occupancy page. Print builds a two-column table of zone id and occupant count from the
' service, then raises GenerateLocalReport with the page title. Producing the report is left to
' whoever handles the event.
Imports Ralvaria.Models
Imports WeifenLuo.WinFormsUI.Docking
Imports XPressEntry
Imports XPressEntryAPIServiceInterface

Namespace Global.XPressEntryForms
    ''' <summary>The Occupancy page: its Print button hands the zones' occupant counts to the host's local report.</summary>
    Public Class frmOccupancy
        Inherits DockContent

        Public Event GenerateLocalReport(sTitle As String, dt As DataTable)

        Private ReadOnly m_api As cXPressEntryAPIServiceInterface

        Public Sub New(api As cXPressEntryAPIServiceInterface, settings As cSettingsVariables, udfs As List(Of UDFData), mySettings As System.Configuration.ApplicationSettingsBase)
            m_api = api
            Text = "Occupancy"
            Dim btn As New Button With {.Text = "Print", .Dock = DockStyle.Top}
            ' The table is built at click time, so each print shows the counts as they are then.
            AddHandler btn.Click, Sub() RaiseEvent GenerateLocalReport(Text, GetOccupancyTable())
            Controls.Add(btn)
        End Sub

        Public Function GetOccupancyTable() As DataTable
            Dim dt As New DataTable("Occupancy")
            dt.Columns.Add("zone_id", GetType(Integer))
            dt.Columns.Add("occupants", GetType(Integer))
            ' Makes one GetZones call plus one count call per zone, so three zones make four
            ' service calls. A Nothing list yields a table with its two columns and no rows.
            Dim lst = m_api.GetZones("")
            If lst IsNot Nothing Then
                For Each z As ZoneData In lst
                    dt.Rows.Add(z.id, m_api.GetZoneOccupantCount(z.id))
                Next
            End If
            Return dt
        End Function
    End Class
End Namespace
