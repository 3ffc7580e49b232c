Imports Ralvaria.Models
Imports System.Globalization

''' <summary>
''' This module Handles enumerations which are common between XPressEntry server and Client
''' </summary>
Public Module modGuardSharedEnums

    ''' <summary>
    ''' Turns a guard page value into the caption shown to clients.
    ''' </summary>
    Function GetClientFormName(gp As modXPEModelDataTypes.GUARD_PAGES) As String
        Dim sText As String = ""

        Dim ti As TextInfo = CultureInfo.CurrentCulture.TextInfo

        Select Case gp
            ' Title-casing would give "Add Edit Info", so this page keeps its slash through a
            ' fixed string.
            Case modXPEModelDataTypes.GUARD_PAGES.ADD_EDIT_INFO
                sText = "Add/Edit Info"
            Case Else

                ' ToLower comes first because ToTitleCase leaves all-upper words unchanged. For
                ' example, "FOO_BAR" becomes "Foo Bar". Casing follows the current culture, so the
                ' result can differ between machines.
                sText = ti.ToTitleCase(gp.ToString.ToLower.Replace("_", " "))
        End Select

        Return sText

    End Function

    ''' <summary>
    ''' towards the bottom of the msg displayed on the forms, client and server info is displayed. To avoid overwhelming the client, certain indexes are listed as "hidden"
    ''' If any of the following unwanted strings appear, then the associated index is skipped when making the msg
    ''' this has to match the IDs possible returned from QueryString_XPE
    ''' </summary>
    Public g_lstClientActivityColumnHiddenNames As New List(Of String) From {"RowNum", "id", "reader_id", "door_id", "user_id", "badge_id", "zone_start_id", "zone_end_id", "paired_activity_id", "processed", "deleted_at", "created_at", "updated_at", "full_text", "auto_exit", "timestamp1", "external_id", "external_data", "destination", "occupancy"}


    ''' <summary>
    ''' Keys are activity column names; values are the headers shown to clients.
    ''' </summary>
    Public g_dicClientActivityColumnMappings As New Dictionary(Of String, String) From {
        {"entry_granted", "Entry Granted"},
        {"timestamp", "Timestamp"},
        {"access_granted", "Access Granted"},
        {"name", "Name"},
        {"company_name", "Company Name"},
        {"zone_name", "Zone"},
        {"zone_start", "Zone Start"},
        {"door_name", "Door"},
        {"reader_name", "Reader"},
        {"badge_no", "Badge No"},
        {"user_name", "User Name"},
        {"notes", "Notes"},
        {"company", "Company"},
        {"employee_no", "Employee No"}
    }

    Public Function GetEnabledListFromSettings(ByRef bAllEnabled As Boolean, ByRef sEnabledPages As String) As List(Of modXPEModelDataTypes.GUARD_PAGES)
        Dim lstEnabled As New List(Of modXPEModelDataTypes.GUARD_PAGES)
        Dim sa() As String = sEnabledPages.Split(";"c)

        ' Split always yields at least one element, so the empty-string check is what decides. An
        ' empty string means all pages are enabled and the list is empty. A non-empty string that
        ' matches nothing gives bAllEnabled False and an empty list.
        If sa.Length > 0 And Not String.IsNullOrEmpty(sEnabledPages) Then
            For Each s As String In sa
                ' gp is an Integer, so gp.ToString is the numeric value. Entries must be numbers,
                ' such as "3;7", not enum names. Matching is exact, so " 3" is skipped, and a
                ' repeated entry is added twice.
                For Each gp As Integer In [Enum].GetValues(GetType(modXPEModelDataTypes.GUARD_PAGES))
                    If gp.ToString = s Then
                        lstEnabled.Add(CType(gp, modXPEModelDataTypes.GUARD_PAGES))
                    End If
                Next
            Next
            bAllEnabled = False
        Else
            bAllEnabled = True
        End If

        Return lstEnabled

    End Function

End Module
