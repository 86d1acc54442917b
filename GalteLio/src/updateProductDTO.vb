''' <summary>
''' Holds the fields of one product record: string IDs for property, vendor, product and storage,
''' name and measurement text, an Integer quantity, Decimal price and discount, an active flag,
''' photo bytes and the updating user.
''' </summary>
Public Class updateProductDTO
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
    Public Property CPRODUCT_ID As String
    Public Property CPRODUCT_NAME As String
    Public Property IPRODUCT_QUANTITY As Integer
    Public Property CPRODUCT_MEASUREMENT As String
    Public Property NPRODUCT_PRICE As Decimal
    Public Property NPRODUCT_DISCOUNT As Decimal
    Public Property LACTIVE As Boolean
    Public Property CSTORAGE_ID As String
    Public Property OPHOTO As Byte()
    Public Property CUPDATE_BY As String
End Class
