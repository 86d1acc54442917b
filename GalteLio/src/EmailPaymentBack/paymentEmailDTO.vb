Namespace Global.EmailPaymentBack
    ''' <summary>
    ''' What a payment e-mail carries. CMEMBER_ID is the recipient's e-mail address (the booking's
    ''' e-mail address); CGUID is the payment request id; CAMOUNT is the amount as text.
    ''' </summary>
    Public Class paymentEmailDTO
        Public Property CURL_JOKUL As String
        Public Property CCOMPANY_ID As String
        Public Property CDRIVING_RANGE_CODE As String
        Public Property CAGENT_CODE As String
        Public Property CLANGUAGE_ID As String
        Public Property CONLINE_BOOKING_CODE As String
        Public Property CMEMBER_ID As String
        Public Property CAMOUNT As String
        Public Property CGUID As String
    End Class

    ''' <summary>
    ''' Key of getBookingInfoJokul: the gateway request id.
    ''' </summary>
    Public Class DetailDTO
        Public Property CREQUEST_ID As String
    End Class

    ''' <summary>
    ''' The booking behind a gateway request id, a row of RSP_BF_GET_BOOKING_INFO_JOKUL.
    ''' </summary>
    Public Class DetailResultDTO
        Public Property CPROPERTY_ID As String
        ''' <summary>
        ''' The user who booked; the notification is recorded under this login id.
        ''' </summary>
        Public Property CTENANT_ID As String
        ''' <summary>
        ''' The booking code (the booking's CGUID, sent to the gateway as the invoice number).
        ''' </summary>
        Public Property CREF_NO As String
        Public Property CCUSTOMER_NAME As String
        Public Property CBOOKING_EMAIL_ADDRESS As String
    End Class
End Namespace
