Imports System.Runtime.Serialization

''' <summary>Filter of the data manager's sync summaries.</summary>
<DataContract>
Partial Public Class SyncSummaryFilter
End Class

''' <summary>Filter of one sync's log lines.</summary>
<DataContract>
Partial Public Class SyncLogFilter
End Class

''' <summary>A table answered by an async operation, or the error that stopped it.</summary>
<DataContract>
Partial Public Class AsyncDataTableResult
    <DataMember> Public Data As DataTable
    <DataMember> Public ErrorMessage As String = ""
End Class

''' <summary>The outcome of a data manager run.</summary>
<DataContract>
Partial Public Class SyncResult
    <DataMember> Public Success As Boolean
    <DataMember> Public ErrorMessage As String = ""
End Class

''' <summary>The outcome of an async operation that returns no data.</summary>
<DataContract>
Partial Public Class ErrorResult
    <DataMember> Public Success As Boolean
    <DataMember> Public ErrorMessage As String = ""
End Class

''' <summary>The fault a client gets when an async operation was cancelled.</summary>
<DataContract>
Partial Public Class TaskCancelledFault
    <DataMember> Public OperationId As Guid
    <DataMember> Public Message As String = ""
End Class
