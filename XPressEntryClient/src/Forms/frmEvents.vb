Imports WeifenLuo.WinFormsUI.Docking
Imports XPressEntry
Imports XPressEntryAPIServiceInterface

Namespace Global.XPressEntryForms
    ''' <summary>The Events page of the guard client, docked in the host's DockPanel.</summary>
    Public Class frmEvents
        Inherits DockContent

        Public Sub New(api As cXPressEntryAPIServiceInterface, settings As cSettingsVariables)
            Text = "Events"
        End Sub
    End Class
End Namespace
