''' <summary>
''' Carries a property ID, a culture ID and an active-facility flag, with no logic.
''' </summary>
Public Class getFacilityListDTO
    Property CPROPERTY_ID As String
    Property CCULTURE_ID As String
    Property LACTIVE_FACILITY As Boolean
End Class
