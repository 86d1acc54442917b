''' <summary>
''' Holds a user's ID, name, email, role type and description, vendor ID and sharing settings, plus
''' a Boolean active flag; the sharing percentage is a string.
''' </summary>
Public Class OsUserLoginResultDTO
    Public Property CUSER_ID As String
    Public Property CUSER_NAME As String
    Public Property CUSER_EMAIL As String
    Public Property LACTIVE As Boolean
    Public Property CROLE_TYPE As String
    Public Property CROLE_DESCRIPTION As String
    Public Property CVENDOR_ID As String
    Public Property CSHARING_TYPE As String
    Public Property CSHARING_PERCENTAGE As String

End Class
