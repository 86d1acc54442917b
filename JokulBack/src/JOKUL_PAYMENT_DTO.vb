''' <summary>
''' Declares a nested payment request shape: an order with amount, invoice, currency, redirect URLs
''' and line items, plus payment and customer parts.
''' </summary>
Public Class JOKUL_PAYMENT_PARAM_DTO
    Public Property order As OrderPaymentDTO
    Public Property payment As Payment_PaymentDTO
    Public Property customer As CustomerPaymentDTO

End Class
Public Class OrderPaymentDTO
    ''' <summary>
    ''' Integer, so fractional amounts cannot be held.
    ''' </summary>
    Public Property amount As Integer
    Public Property invoice_number As String
    Public Property currency As String
    Public Property callback_url As String
    Public Property failed_url As String
    Public Property auto_redirect As Boolean

    Public Property line_items As List(Of Line_itemsPaymentDTO)

End Class
Public Class Payment_PaymentDTO
    Public Property payment_due_date As String
End Class
