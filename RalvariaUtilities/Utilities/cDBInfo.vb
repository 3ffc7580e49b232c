' Builds a modal dialog in code where the user picks a database type and edits a connection
' string; the shared instance in modDBInfo is the one other code shows, and its SupportedDBTypes
' narrows the types offered. The caller's ByRef values change only when the user confirms with a
' type selected.
Imports System.Windows.Forms

Namespace Utilities
    Public Module modDBInfo
        ''' <summary>The database connection dialog that cSyncDB.ChangeDatabase shows.</summary>
        Public objDBInfo As New cDBInfo
    End Module

    Public Class cDBInfo
        ''' <summary>The types the dialog offers; all of DB_TYPES when not set.</summary>
        Public SupportedDBTypes As List(Of DB_TYPES)

        ''' <summary>
        ''' Shows the type and connection string for editing; on OK both are handed back.
        ''' </summary>
        Public Function ShowSetDialogInfo(ByRef sConn As String, ByRef iConnType As Integer) As DialogResult
            Dim lstTypes As List(Of DB_TYPES) = SupportedDBTypes
            ' With SupportedDBTypes unset, every DB_TYPES value is offered; this list's order sets
            ' both the combo order and the index lookup below.
            If lstTypes Is Nothing Then lstTypes = [Enum].GetValues(GetType(DB_TYPES)).Cast(Of DB_TYPES).ToList()
            Using frm As New Form With {.Text = "Database", .Width = 520, .Height = 150, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen}
                Dim cboType As New ComboBox With {.Left = 10, .Top = 10, .Width = 150, .DropDownStyle = ComboBoxStyle.DropDownList}
                Dim txtConn As New TextBox With {.Left = 170, .Top = 10, .Width = 320, .Text = sConn}
                Dim btnOK As New Button With {.Text = "OK", .Left = 330, .Top = 50, .DialogResult = DialogResult.OK}
                Dim btnCancel As New Button With {.Text = "Cancel", .Left = 415, .Top = 50, .DialogResult = DialogResult.Cancel}
                For Each t As DB_TYPES In lstTypes
                    cboType.Items.Add(t)
                Next
                ' IndexOf gives -1 when the stored type is not in the list, for example Sqlite
                ' when SupportedDBTypes holds only MYSQL, and the combo then opens with nothing
                ' selected.
                cboType.SelectedIndex = lstTypes.IndexOf(CType(iConnType, DB_TYPES))
                frm.Controls.AddRange({cboType, txtConn, btnOK, btnCancel})
                ' Enter and Escape act through these two buttons, whose DialogResult closes the
                ' form.
                frm.AcceptButton = btnOK
                frm.CancelButton = btnCancel
                Dim res As DialogResult = frm.ShowDialog()
                ' The ByRef arguments are written only here, so Cancel leaves the caller's values
                ' as they were.
                If res = DialogResult.OK AndAlso cboType.SelectedItem IsNot Nothing Then
                    sConn = txtConn.Text
                    iConnType = CInt(cboType.SelectedItem)
                ElseIf res = DialogResult.OK Then
                    res = DialogResult.Cancel
                End If
                Return res
            End Using
        End Function
    End Class
End Namespace
