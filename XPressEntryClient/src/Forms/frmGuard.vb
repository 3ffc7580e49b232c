' A docked page titled Visitor that keeps, for its whole lifetime, the guard page it was created
' for.
Imports Ralvaria.Models
Imports WeifenLuo.WinFormsUI.Docking
Imports XPressEntry

Namespace Global.XPressEntryForms
    ''' <summary>The guard (visitor) page.</summary>
    Public Class frmGuard
        Inherits DockContent
        ''' <summary>
        ''' Set only in the constructor.
        ''' </summary>
        Public ReadOnly Page As GUARD_PAGES

        Public Sub New(pg As GUARD_PAGES, settings As cSettingsVariables, udfs As List(Of UDFData))
            Page = pg
            Text = "Visitor"
        End Sub
    End Class
End Namespace
