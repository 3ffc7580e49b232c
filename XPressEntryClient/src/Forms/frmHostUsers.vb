Imports Ralvaria.Models
Imports WeifenLuo.WinFormsUI.Docking
Imports XPressEntry

Namespace Global.XPressEntryForms
    ''' <summary>The enroll pages (ENROLL, ENROLL_EDUCATION, BLUVISION_ENROLL): one form class, told apart by its page.</summary>
    Public Class frmHostUsers
        Inherits DockContent
        Public ReadOnly Page As GUARD_PAGES

        Public Sub New(settings As cSettingsVariables, udfs As List(Of UDFData), pg As GUARD_PAGES)
            Page = pg
            Select Case pg
                Case GUARD_PAGES.ENROLL_EDUCATION : Text = "Education Enroll"
                Case GUARD_PAGES.BLUVISION_ENROLL : Text = "Bluvision Enroll"
                Case Else : Text = "Enroll"
            End Select
        End Sub

        ''' <summary>The saved layout keeps the page as the name's ending (frmEnroll, frmEducationEnroll, frmBluvisionEnroll).</summary>
        Protected Overrides Function GetPersistString() As String
            Return MyBase.GetPersistString() & ",frm" & Text.Replace(" ", "")
        End Function
    End Class
End Namespace
