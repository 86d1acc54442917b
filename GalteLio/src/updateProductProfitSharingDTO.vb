''' <summary>
''' Holds company, property, vendor and product IDs as strings, plus two Decimal amounts: a sharing
''' percentage and a sharing value.
''' </summary>
Public Class updateProductProfitSharingDTO
    Public Property CCOMPANY_ID As String
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
    Public Property CPRODUCT_ID As String
    Public Property NPRODUCT_SHARING_PRECENTAGE As Decimal
    Public Property NPRODUCT_SHARING_VALUE As Decimal
End Class
