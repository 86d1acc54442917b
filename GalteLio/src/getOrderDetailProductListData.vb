''' <summary>
''' Holds one product line whose quantity, price, discount and subtotal are stored independently, so
''' nothing here recomputes NORDERING_SUBTOTAL_PRODUCT_PRICE from the others.
''' </summary>
Public Class getOrderDetailProductListData

    Public Property CPRODUCT_ID As String
    Public Property CPRODUCT_NAME As String
    Public Property IORDERING_PRODUCT_QUANTITY As Integer
    Public Property NORDERING_PRODUCT_PRICE As Decimal
    Public Property NORDERING_PRODUCT_DISCOUNT As Decimal
    Public Property NORDERING_SUBTOTAL_PRODUCT_PRICE As Decimal
    Public Property CSTORAGE_ID As String

End Class
