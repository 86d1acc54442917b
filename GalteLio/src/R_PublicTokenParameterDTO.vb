''' <summary>
''' Request body for a public token: customer id, client id and client secret.
''' </summary>
Public Class R_PublicTokenParameterDTO
    Public Property CCUSTOMER_ID As String
    Public Property CLIENT_ID As String
    Public Property CLIENT_SECRET As String
End Class
