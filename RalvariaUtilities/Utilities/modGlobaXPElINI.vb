' Writes and reads the shared default settings INI kept in the common application data folder.
' CreateAndSaveGlobalINIIfNotExists puts caller-supplied text at that path.
' LoadGlobalINIValuesIntoHT takes a file path and parses up to three meaningful lines into a
' Hashtable: a connection type and string, then a synchronizer method and machine name, then a
' certificate identity. Both functions report failure through the ByRef sErr and leave it
' untouched on success.
Imports Ralvaria.Utilities
Imports System.IO

Namespace Utilities
Public Module modGlobaXPElINI
    Public Const GLOBAL_INI_FILENAME As String = "default_settings.ini"

    ''' <summary>
    ''' The folder path is joined to the file name by plain concatenation, so it has to end in a
    ''' separator. Returns True after writing, and also when the file already exists and bOverwrite
    ''' is False, in which case nothing is written. False means sErr holds the exception text from
    ''' resolving the folder or writing the file.
    ''' </summary>
    Public Function CreateAndSaveGlobalINIIfNotExists(bOverwrite As Boolean, sText As String, ByRef sErr As String) As Boolean
        Dim bReturn As Boolean = False
        Dim sINIPath As String = ""

        Try
            sINIPath = GetAndCreateAppDataPath(True) & GLOBAL_INI_FILENAME   'COMMON APP DATA PATH
        Catch ex As Exception
            sErr = ex.Message
            Return False
        End Try


        If Not File.Exists(sINIPath) Or bOverwrite Then
            Try
                File.WriteAllText(sINIPath, sText)
                bReturn = True
            Catch ex As Exception
                sErr = ex.Message
                bReturn = False
            End Try
        Else
            bReturn = True
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Returns Nothing, with sErr unset, when the file is empty or its first line has no comma. The
    ''' second and third lines are optional, and a second line without a comma adds no synchronizer
    ''' keys.
    ''' </summary>
    Public Function LoadGlobalINIValuesIntoHT(sINIPath As String, ByRef sErr As String) As Hashtable
        Dim ht_ini As Hashtable = Nothing
        Dim line() As String
        Dim line0 As String

        Dim comma_pos As Integer

        Try
            If File.Exists(sINIPath) Then
                line = System.IO.File.ReadAllLines(sINIPath)
                If line.Length > 0 Then
                    line0 = line(0)
                    ' InStr is 1-based while Substring is 0-based, so comma_pos - 1 is the length
                    ' before the comma and Substring(comma_pos) starts just after it. For
                    ' "SQL,Server=x", InStr gives 4, yielding "SQL" and "Server=x". Only the first
                    ' comma splits, so later commas stay in the second value.
                    comma_pos = InStr(line0, ",")
                    If comma_pos > 0 Then
                        ht_ini = New Hashtable
                        ht_ini("ConnectionType") = line0.Substring(0, comma_pos - 1)
                        ht_ini("ConnectionString") = line0.Substring(comma_pos)

                        If line.Length > 1 Then
                            line0 = line(1)
                            comma_pos = InStr(line0, ",")
                            If comma_pos > 0 Then
                                ht_ini("SynchronizerMethod") = line0.Substring(0, comma_pos - 1)
                                ht_ini("SynchronizerMachineName") = line0.Substring(comma_pos)
                            End If

                            If line.Length > 2 Then
                                If Not String.IsNullOrEmpty(line(2)) Then
                                    ht_ini("ServiceCertificateIdentity") = line(2)
                                End If
                            End If
                        End If

                    End If
                End If
            Else
                sErr = "INI File doesn't exist"
            End If
        Catch ex As Exception
            sErr = ex.Message
            ht_ini = Nothing
        End Try

        Return ht_ini
    End Function

End Module
End Namespace
