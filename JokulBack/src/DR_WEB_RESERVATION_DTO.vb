''' <summary>
''' Three property-only classes: a reservation record of string codes, and two single-string
''' wrappers for a request ID and a reference number.
''' </summary>
Public Class DR_WEB_RESERVATION_DTO
    Public Property CCOMPANY_ID As String
    Public Property CUSER_ID As String
    Public Property CDRIVING_RANGE_CODE As String
    Public Property CAGENT_CODE As String
    Public Property CONLINE_BOOKING_CODE As String
    Public Property CPAYMENT_REQUEST_ID As String


End Class
Public Class PaymentResultDTO

    Public Property CREQUEST_ID As String


End Class
Public Class REFNO_DTO

    Public Property CREF_NO As String


End Class
