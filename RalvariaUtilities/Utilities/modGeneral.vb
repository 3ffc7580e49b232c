Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Namespace Utilities

    Public Module modGeneral

        ''' <summary>
        ''' The exception's messages (inner ones too) and stack trace, after the names of up to
        ''' iDepth calling methods.
        ''' </summary>
        Public Function GetExceptionText(ByVal e As Exception, Optional ByVal iDepth As Integer = 20) As String
            Dim sb As New System.Text.StringBuilder
            Try
                sb.AppendLine("---Calling Functions---------------------------")
                Dim st As New StackTrace(1)
                For x As Integer = 0 To Math.Min(st.FrameCount, iDepth) - 1
                    sb.AppendLine("  " & st.GetFrame(x).GetMethod().Name)
                Next
                sb.AppendLine("---Exception Message--------------------------")
                Dim ex As Exception = e
                Do While ex IsNot Nothing
                    sb.AppendLine(ex.Message)
                    ex = ex.InnerException
                Loop
                sb.AppendLine("---Exception Stack Trace----------------------")
                sb.AppendLine(e.StackTrace)
            Catch
            End Try
            Return sb.ToString()
        End Function

        ''' <summary>A Hashtable (or any serializable object) as Base64 text.</summary>
        Public Function SerializeDatatoB64(oData As Object) As String
            Using ms As New MemoryStream()
                Dim bf As New BinaryFormatter()
                bf.Serialize(ms, oData)
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        End Function

        ''' <summary>The object read back from SerializeDatatoB64's text; Nothing when the text is empty.</summary>
        Public Function DeSerializeDataFromB64(sData As String) As Object
            If String.IsNullOrEmpty(sData) Then Return Nothing
            Using ms As New MemoryStream(Convert.FromBase64String(sData))
                Return New BinaryFormatter().Deserialize(ms)
            End Using
        End Function

        ''' <summary>
        ''' The program's data folder (the all-users one when bCommon), created when missing, ending
        ''' in a path separator.
        ''' </summary>
        Public Function GetAndCreateAppDataPath(bCommon As Boolean) As String
            Dim sBase As String = Environment.GetFolderPath(If(bCommon, Environment.SpecialFolder.CommonApplicationData, Environment.SpecialFolder.ApplicationData))
            If String.IsNullOrEmpty(sBase) Then sBase = Path.GetTempPath()
            Dim sPath As String = Path.Combine(sBase, "Ralvaria", "XPressEntry")
            Directory.CreateDirectory(sPath)
            Return sPath & Path.DirectorySeparatorChar
        End Function

    End Module

End Namespace
