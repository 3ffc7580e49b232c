Imports WeifenLuo.WinFormsUI.Docking
Imports XPressEntry
Imports XPressEntryAPIServiceInterface

Namespace Global.XPressEntryForms
    ''' <summary>The Alarms page of the guard client, docked in the host's DockPanel.</summary>
    Public Class frmAlarms
        Inherits DockContent

        Public Sub New(api As cXPressEntryAPIServiceInterface, settings As cSettingsVariables, parent As Form)
            Text = "Alarms"
        End Sub
    End Class
End Namespace
