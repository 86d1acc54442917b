''' <summary>
''' Identifies a booking by property, transaction, booking number, facility and venue, and carries a
''' new date string, a new person count, the login and BookingTimeList entries.
''' </summary>
Public Class rescheduleBookingFacilityDTO

    Public Property CPROPERTY_ID As String
    Public Property CTRANSACTION_CODE As String
    Public Property CBOOKING_NO As String
    Public Property CFACILITY_CODE As String
    Public Property CVENUE_CODE As String
    Public Property CNEW_BOOKING_DATE As String
    Public Property INEW_TOTAL_PERSON As Integer
    Public Property CUSER_LOGIN_ID As String
    Public Property CBOOKING_TIME_LIST As List(Of BookingTimeList)
End Class
