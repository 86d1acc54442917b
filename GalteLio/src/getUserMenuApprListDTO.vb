''' <summary>
''' Holds a company ID and a user ID as two strings.
''' </summary>
Public Class getUserMenuApprListDTO
    Property CCOMPANY_ID As String
    Property CUSER_ID As String

End Class
