Imports WeifenLuo.WinFormsUI.Docking
Imports XPressEntry
Imports XPressEntryAPIServiceInterface

Namespace Global.XPressEntryForms
    ''' <summary>The HealthCheck page of the guard client, docked in the host's DockPanel.</summary>
    Public Class frmHealthCheck
        Inherits DockContent

        Public Sub New(api As cXPressEntryAPIServiceInterface, settings As cSettingsVariables)
            Text = "HealthCheck"
        End Sub
    End Class
End Namespace
