''' <summary>
''' Carries three string identifiers, each Nothing until a caller assigns it.
''' </summary>
Public Class getProductDetailDTO

    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
    Public Property CPRODUCT_ID As String

End Class
