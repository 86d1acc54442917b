''' <summary>
''' Four strings: a property, a booking number, a reference number and a login user.
''' </summary>
Public Class confirmPaymentBookingFacilityDTO
    Public Property CPROPERTY_ID As String
    Public Property CBOOKING_NO As String
    Public Property CREF_NO As String
    Public Property CUSER_LOGIN_ID As String
End Class
