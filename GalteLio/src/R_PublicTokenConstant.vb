''' <summary>
''' Values used to validate public tokens: secret, issuer and audience. A parameter name is also
''' kept for the application token.
''' </summary>
Friend Class R_PublicTokenConstant
    Public Shared ReadOnly Property PUBLIC_SECRET_CODE = "YOUR_PUBLIC_SECRET_CODE"
    Public Shared ReadOnly Property PUBLIC_TOKEN_ISSUER = "http://tokenissuer.example"
    Public Shared ReadOnly Property PUBLIC_TOKEN_AUDIENCE = "http://tokenissuer.example"

    Public Shared ReadOnly Property APPLICATION_TOKEN_PARAMETER_NAME = "R_PUBLIC_TOKEN_PARAMETER"
End Class
