''' <summary>
''' Holds the result of one booking as returned to the caller: facility and venue names, slot times,
''' capacity, the three fee amounts and payment details.
''' </summary>
Public Class maintainBookingFacilityResultDTO
    Public Property CPROPERTY_ID As String
    Public Property CFACILITY_CODE As String
    Public Property CFACILITY_NAME As String
    Public Property CCUSTOMER_NAME As String
    Public Property CGUEST_PHONE_NO As String
    Public Property CBOOKING_NO As String
    Public Property CVENUE_CODE As String
    Public Property CVENUE_NAME As String
    Public Property CBOOKING_START_TIME As String
    Public Property CBOOKING_END_TIME As String
    Public Property NCURRENT_CAPACITY As Decimal
    Public Property NBOOKING_FEE As Decimal
    Public Property NVAT_AMOUNT As Decimal
    Public Property NTOTAL_BOOKING_FEE As Decimal
    Public Property CDESCRIPTION As String
    Public Property CGUID As String
    ''' <summary>
    ''' Defaults to False when never assigned, so an unset result reads as needing no payment.
    ''' </summary>
    Public Property LNEED_PAYMENT As Boolean
    Public Property CURL_JOKUL As String
End Class
