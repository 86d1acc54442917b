''' <summary>
''' Carries two strings plus the Integers IPAGE and IROW, which default to zero.
''' </summary>
Public Class getProductListDTO
   
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
    Public Property IPAGE As Integer
    Public Property IROW As Integer

End Class
