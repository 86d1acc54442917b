''' <summary>
''' Listing request with user, company, two type filters and FilterOrderByDate, all as text.
''' </summary>
Public Class B2BgetApprovalDocumentsDTO

    Public Property UsrId As String
    Public Property CoID As String
    Public Property FilterTrTyp As String
    Public Property FilterStrTyp As String
    Public Property FilterOrderByDate As String
End Class
