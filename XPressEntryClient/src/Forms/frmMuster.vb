Imports Ralvaria.Models
Imports WeifenLuo.WinFormsUI.Docking
Imports XPressEntry
Imports XPressEntryAPIServiceInterface

Namespace Global.XPressEntryForms
    ''' <summary>The Muster page of the guard client, docked in the host's DockPanel.</summary>
    Public Class frmMuster
        Inherits DockContent

        Public Sub New(api As cXPressEntryAPIServiceInterface, settings As cSettingsVariables, iClientReaderID As Integer, sClientReaderName As String, parent As Form, udfs As List(Of UDFData), mySettings As System.Configuration.ApplicationSettingsBase)
            Text = "Muster"
        End Sub
    End Class
End Namespace
