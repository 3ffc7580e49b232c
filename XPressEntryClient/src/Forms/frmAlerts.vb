Imports WeifenLuo.WinFormsUI.Docking

Namespace Global.XPressEntryForms
    ''' <summary>The Alerts page of the guard client, docked in the host's DockPanel.</summary>
    Public Class frmAlerts
        Inherits DockContent

        Public Sub New()
            Text = "Alerts"
        End Sub
    End Class
End Namespace
