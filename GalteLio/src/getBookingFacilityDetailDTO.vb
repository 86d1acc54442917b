''' <summary>
''' Three strings: a property, a booking number and a culture identifier.
''' </summary>
Public Class getBookingFacilityDetailDTO
    Public Property CPROPERTY_ID As String
    Public Property CBOOKING_NO As String
    Public Property CCULTURE_ID As String

End Class
