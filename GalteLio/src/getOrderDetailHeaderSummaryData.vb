''' <summary>
''' Holds three Decimal totals; nothing in the class computes them from other values.
''' </summary>
Public Class getOrderDetailHeaderSummaryData

    Public Property NORDERING_SUMMARY_SUBTOTAL_PRODUCT_PRICE As Decimal
    Public Property NORDERING_SUMMARY_SUBTOTAL_PRODUCT_DISCOUNT As Decimal
    Public Property NORDERING_SUMMARY_NETT As Decimal

End Class
