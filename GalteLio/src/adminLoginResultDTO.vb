''' <summary>
''' Admin login result with text identifiers and email, plus the LACTIVE Boolean flag.
''' </summary>
Public Class adminLoginResultDTO
    Public Property CPROPERTY_ID As String
    Public Property CADMIN_ID As String
    Public Property CADMIN_NAME As String
    Public Property CEMAIL_ADDRESS As String
    Public Property LACTIVE As Boolean
End Class
