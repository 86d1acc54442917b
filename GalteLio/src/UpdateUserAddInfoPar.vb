''' <summary>
''' Parameters pairing a user id with a token id.
''' </summary>
Public Class UpdateUserAddInfoPar
    Public Property CUSER_ID As String
    Public Property CTOKEN_ID As String
End Class
