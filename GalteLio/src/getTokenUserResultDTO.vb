''' <summary>
''' Holds a list of entries, initialized empty, each with an access token, its type and an integer
''' expiry.
''' </summary>
Public Class getTokenUserResultDTO
    Public Property data As New List(Of getTokenUserResultData)
End Class

Public Class getTokenUserResultData
    Public Property access_token As String
    Public Property token_type As String
    Public Property expires_in As Integer
End Class
