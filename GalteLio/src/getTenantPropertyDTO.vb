''' <summary>
''' Holds a property ID and a user login ID as two strings.
''' </summary>
Public Class getTenantPropertyDTO
    Property CPROPERTY_ID As String
    Property CUSER_LOGIN_ID As String
End Class
