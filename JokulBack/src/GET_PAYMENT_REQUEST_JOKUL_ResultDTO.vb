''' <summary>
''' A stored payment request, a row of RSP_PG_GET_PAYMENT_REQUEST_JOKUL for one request id.
''' </summary>
Public Class GET_PAYMENT_REQUEST_JOKUL_ResultDTO
    Public Property CREQUEST_ID As String
    ''' <summary>
    ''' The module that asked for the payment, e.g. BOOKING_FACILITY.
    ''' </summary>
    Public Property CREQUEST_TYPE As String
    ''' <summary>
    ''' The invoice number sent to the gateway; the status path ends with it.
    ''' </summary>
    Public Property CREF_NO As String
End Class
