''' <summary>
''' Keys that link a reservation extension to its payment request
''' (RSP_DR_UPDATE_EXTEND_RSV_PAYMENT_REQUEST).
''' </summary>
Public Class UPDATE_EXTEND_PAYMENT_DTO
    Public Property CCOMPANY_ID As String
    Public Property CDRIVING_RANGE_CODE As String
    Public Property VAR_NEW_ID As String
    Public Property CPAYMENT_REQUEST_ID As String
End Class

''' <summary>
''' Result row of RSP_PG_NOTIFY_PAYMENT_REQUEST_JOKUL: ERROR_0000 when the notification was
''' recorded.
''' </summary>
Public Class UPDATE_NOTIFY_RESULTDTO
    Public Property CERROR_CODE As String
End Class
