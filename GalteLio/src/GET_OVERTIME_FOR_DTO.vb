' Holds a code and a name as plain strings, with no behaviour.
Imports R_Common

Public Class GET_OVERTIME_FOR_DTO
    Public Property CCODE As String
    Public Property CNAME As String
End Class
