Imports WeifenLuo.WinFormsUI.Docking
Imports XPressEntry
Imports XPressEntryAPIServiceInterface

Namespace Global.XPressEntryForms
    ''' <summary>The Reader Status page, with its own menu and status strip (hidden while docked in the host).</summary>
    Public Class frmReaderStatus
        Inherits DockContent

        Public ReadOnly MenuStrip1 As New MenuStrip()
        Public ReadOnly SwitchViewToolStripMenuItem As New ToolStripMenuItem("Switch View")
        Public ReadOnly StatusStrip1 As New StatusStrip()

        Public Sub New(api As cXPressEntryAPIServiceInterface, settings As cSettingsVariables)
            Text = "Reader Status"
            MenuStrip1.Items.Add(SwitchViewToolStripMenuItem)
            Controls.Add(StatusStrip1)
            Controls.Add(MenuStrip1)
        End Sub
    End Class
End Namespace
