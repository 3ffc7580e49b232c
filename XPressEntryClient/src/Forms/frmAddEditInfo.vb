' Shows the Add/Edit Info page in the host's docking panel. Its one added behaviour is raising
' CloseError when the page closes, so whoever holds the page can close the host's error bar.
Imports Ralvaria.Models
Imports WeifenLuo.WinFormsUI.Docking
Imports XPressEntry
Imports XPressEntryAPIServiceInterface

Namespace Global.XPressEntryForms
    ''' <summary>The Add/Edit Info page.</summary>
    Public Class frmAddEditInfo
        Inherits DockContent

        ''' <summary>Asks the host to close its error message bar.</summary>
        Public Event CloseError()

        Public Sub New(api As cXPressEntryAPIServiceInterface, settings As cSettingsVariables, iClientReaderID As Integer, sClientReaderName As String, parent As Form, udfs As List(Of UDFData), mySettings As System.Configuration.ApplicationSettingsBase)
            Text = "Add/Edit Info"
        End Sub

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            ' Raised before the base call, so CloseError subscribers run before any FormClosed
            ' handlers.
            RaiseEvent CloseError()
            MyBase.OnFormClosed(e)
        End Sub
    End Class
End Namespace
