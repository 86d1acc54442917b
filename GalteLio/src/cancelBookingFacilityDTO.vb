''' <summary>
''' Holds strings for a property, a booking number, a cancellation reason and a login user.
''' </summary>
Public Class cancelBookingFacilityDTO
    Public Property CPROPERTY_ID As String
    Public Property CBOOKING_NO As String
    Public Property CCANCEL_REASON As String
    Public Property CUSER_LOGIN_ID As String
End Class
