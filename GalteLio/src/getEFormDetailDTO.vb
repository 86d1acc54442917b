' Groups property ID, transaction code, reference date and reference number as strings for an
' e-form detail request.
Option Strict On
Public Class getEFormDetailDTO
    Public Property CPROPERTY_ID As String
    Public Property CTRANSACTION_CODE As String
    Public Property CREFERENCE_DATE As String
    Public Property CREFERENCE_NO As String
End Class
