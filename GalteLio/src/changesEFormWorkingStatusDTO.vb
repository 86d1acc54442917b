''' <summary>
''' Six string fields: property, transaction code, reference date, reference number, working status
''' and user, so the date is kept as text.
''' </summary>
Public Class changesEFormWorkingStatusDTO
    Public Property CPROPERTY_ID As String
    Public Property CTRANSACTION_CODE As String
    Public Property CREFERENCE_DATE As String
    Public Property CREFERENCE_NO As String
    Public Property CWORKING_STATUS As String
    Public Property CUSER_ID As String
End Class
