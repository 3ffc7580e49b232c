Imports Ralvaria.Models
Imports WeifenLuo.WinFormsUI.Docking
Imports XPressEntry

Namespace Global.XPressEntryForms
    ''' <summary>The Activity page of the guard client, docked in the host's DockPanel.</summary>
    Public Class frmActivity
        Inherits DockContent

        Public Sub New(settings As cSettingsVariables, udfs As List(Of UDFData))
            Text = "Activity"
        End Sub
    End Class
End Namespace
