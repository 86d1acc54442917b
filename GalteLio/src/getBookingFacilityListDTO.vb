''' <summary>
''' Carries list query inputs as plain properties: property, culture, program and user identifiers,
''' a history flag, and paging numbers.
''' </summary>
Public Class getBookingFacilityListDTO
    Public Property CPROPERTY_ID As String
    Public Property CCULTURE_ID As String
    Public Property CPROGRAM_ID As String
    Public Property LHISTORY As Boolean
    Public Property CUSER_LOGIN_ID As String

    Public Property iPAGE_NO As Integer
    Public Property iROW_PER_PAGE As Integer
End Class
