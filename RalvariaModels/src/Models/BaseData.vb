Imports System.Runtime.Serialization

''' <summary>
''' The base of every data object that travels between the service and its clients: one table
''' row with its id. Subclasses read their own columns in Fill after MyBase.Fill.
''' </summary>
<DataContract>
<KnownType("GetKnownTypes")>
Public Class BaseData
    <DataMember>
    Public id As Integer = modSafeCasts.INVALID_ID

    Public Sub New()
    End Sub

    Public Sub New(dr As DataRow)
        Fill(dr)
    End Sub

    Public Overridable Sub Fill(dr As DataRow)
        If dr.Table.Columns.Contains("id") Then id = NullToInteger(dr("id"))
    End Sub

    ''' <summary>Every data class of this assembly, so that a member typed BaseData can carry any of them over WCF.</summary>
    Private Shared Function GetKnownTypes() As IEnumerable(Of Type)
        Return GetType(BaseData).Assembly.GetTypes().Where(Function(t) t.IsSubclassOf(GetType(BaseData)))
    End Function

    Public Overridable Function GetSingularName() As String
        Return Me.GetType().Name.Replace("Data", "")
    End Function

    Public Overridable Function GetPluralName() As String
        Return GetSingularName() & "s"
    End Function
End Class
