''' <summary>
''' Carries a property ID, a facility code and a culture ID as plain strings.
''' </summary>
Public Class getFacilityVenueDTO
    Property CPROPERTY_ID As String
    Property CFACILITY_CODE As String
    Property CCULTURE_ID As String
End Class
