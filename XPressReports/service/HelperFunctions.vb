' Returns the current UTC time with its Kind set to Unspecified, for writing to the database.
Imports System.Data.Common

Public Module HelperFunctions

    Public Function UtcNowForDBInsert() As Date
        Dim ld = Date.UtcNow

        Return New DateTime(ld.Ticks, DateTimeKind.Unspecified)
    End Function
End Module
