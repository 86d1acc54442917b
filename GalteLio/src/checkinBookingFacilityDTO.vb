''' <summary>
''' One class holds a property, a booking number and a login user. The other holds a booking number,
''' its status and a check-in description, all as strings.
''' </summary>
Public Class checkinBookingFacilityDTO

    Public Property CPROPERTY_ID As String
    Public Property CBOOKING_NO As String
    Public Property CUSER_LOGIN_ID As String

End Class
Public Class checkinBookingFacilityResultDTO

    Public Property CBOOKING_NO As String
    Public Property CBOOKING_STATUS As String
    Public Property CCHECKIN_DESCRIPTION As String

End Class
