''' <summary>
''' Base for public result DTOs; error defaults to code "0" and an empty message.
''' </summary>
Public MustInherit Class R_PublicResultBaseDTO

#Region "Property"
    Public Property [error] As R_PublicError = New R_PublicError() With {
        .code = "0",
        .message = ""
    }

#End Region

End Class
