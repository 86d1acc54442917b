''' <summary>
''' Carries fee-lookup inputs, with the booking date as a string and ITIME as an integer.
''' </summary>
Public Class getTotalBookingFeeDTO
    Property CPROPERTY_ID As String
    Property CFACILITY_CODE As String
    Property CVENUE_CODE As String
    Property CBOOKING_DATE As String
    Property ITIME As Integer
    Property LTENANT As Boolean
End Class
